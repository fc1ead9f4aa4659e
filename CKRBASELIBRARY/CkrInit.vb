''' <summary>
''' Created by every CKRMOT; it holds nothing that CKRMOT calls.
''' </summary>
Public Class CkrInit
End Class
