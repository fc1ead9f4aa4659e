' Runs the month-end steps of CKRMOT. Arguments: the processing month, the Com connection string,
' the Kei connection string.
Module Program
    Sub Main(args As String())
        Dim ShoriMonth = Integer.Parse(args(0))
        CKRBASELIBRARY.CKRConnectionInfo.ConnectionStringCom = args(1)
        CKRBASELIBRARY.CKRConnectionInfo.ConnectionStringKei = args(2)

        Using clsMot As New CKRMOT.CKRMOT()
            ' Each step reads the table of the one before, so the run stops at the first False.
            If Report("MergeKF76", clsMot.MergeKF76(ShoriMonth)) AndAlso Report("MakeMot", clsMot.MakeMot()) Then
                Report("MakeKOJKAM", clsMot.MakeKOJKAM(ShoriMonth))
            End If
            Report("DropKF76", clsMot.DropKF76())
            Report("DropMOT", clsMot.DropMOT())
            Report("DropKOJKAM", clsMot.DropKOJKAM())
        End Using
    End Sub

    Private Function Report(ByVal StepName As String, ByVal Result As Boolean) As Boolean
        Console.WriteLine("{0}: {1}", StepName, Result)
        Return Result
    End Function
End Module
