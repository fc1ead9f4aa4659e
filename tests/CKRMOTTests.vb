''' <summary>
''' The jobs of CKRMOT through the real chain: CKRMOT, DataConnection, SqlClient, the stand-in and
''' PostgreSQL. One class, so the tests run one at a time: CKRMOT's connections are Shared.
''' </summary>
Public Class CKRMOTTests
    ''' <summary>
    ''' Each test gets its own pair of sessions, because xUnit makes a new instance per test.
    ''' DataConnection keeps its SqlConnection open after the first statement, so the temporary
    ''' tables CKRMOT builds on ConKei are still there when Rows reads them.
    ''' </summary>
    Private ReadOnly ConCom As New COMLIBRARY.DataConnection(ConnectionStringCom)
    Private ReadOnly ConKei As New COMLIBRARY.DataConnection(ConnectionStringKei)

    ''' <summary>
    ''' Runs before every test, so each one starts from empty kf tables. The temporary tables of an
    ''' earlier test belong to that test's own sessions.
    ''' </summary>
    Public Sub New()
        Reset()
    End Sub

    ''' <summary>
    ''' Runs MergeKF76, MakeMot and MakeKOJKAM on the test's own connections.
    ''' </summary>
    Private Sub RunSteps(ByVal ShoriMonth As Integer)
        ' The order matters: MakeMot reads #KF76, and with no #KF76 it fails with "does not
        ' exist", as the error test shows.
        Dim mot As New CKRMOT.CKRMOT(ConCom, ConKei)
        Assert.True(mot.MergeKF76(ShoriMonth))
        Assert.True(mot.MakeMot())
        Assert.True(mot.MakeKOJKAM(ShoriMonth))
    End Sub

    ''' <summary>
    ''' A KF76 entry of Amount in Month with both sides on job 10, work type 20.
    ''' </summary>
    Private Sub Entry(ByVal Month As Integer, ByVal Debit As Integer, ByVal Credit As Integer, ByVal Amount As Long, Optional ByVal DebitBreakdown As Integer = 0, Optional ByVal CreditBreakdown As Integer = 0)
        ' Debit and credit carry the same Amount, so the entry balances. 削除FLG 1 with a month from
        ' 0 to the processing month is a row MergeKF76 keeps.
        Insert("ckrkei.kf76", "月数", Month, "削除FLG", 1,
               "借方科目コード", Debit, "借方未成工事内訳", DebitBreakdown, "借方金額", Amount, "借方工事コード", 10, "借方工種コード", 20,
               "貸方科目コード", Credit, "貸方未成工事内訳", CreditBreakdown, "貸方金額", Amount, "貸方工事コード", 10, "貸方工種コード", 20)
    End Sub

    ''' <summary>
    ''' Job 10 with work type 20, registered in month 1.
    ''' </summary>
    Private Sub Job()
        ' A job registered in month 1 with one work type, built the same way as job 10 in the
        ' MakeKOJKAM test, which does get rows.
        Insert("ckrcom.kf22", "工事コード", 10, "登録月数", 1)
        Insert("ckrcom.kf23", "工事コード", 10, "工種コード", 20, "品名コード", " ")
    End Sub

    Private Sub Account(ByVal Code As Integer, ByVal Taishaku As Integer, ByVal Nyuryoku As Integer, ByVal Yoso As Integer)
        ' 科目コード is Code * 10, so a row's 外部科目コード shows where it came from; for example, internal
        ' 501 gives 5010.
        Insert("ckrkei.kf10", "内部科目コード", Code, "科目コード", Code * 10, "貸借区分", Taishaku, "工事入力区分", Nyuryoku, "工事要素区分", Yoso)
    End Sub

    Private Sub FixedTaxAccounts()
        ' Fixed number 1 maps to 901 and 2 maps to 902. In the tax-line test, transaction class 1
        ' posts its tax to 901 and class 2 to 902.
        Insert("ckrkei.kf04", "固定科目No", 1, "内部科目コード", 901)
        Insert("ckrkei.kf04", "固定科目No", 2, "内部科目コード", 902)
    End Sub

    Private Function Text(ByVal Row As Dictionary(Of String, Long?), ByVal Columns As String) As String
        ' Rows keeps only number columns, so Text can only name those. A value with nothing in it
        ' prints as NULL, and an unknown name throws.
        Return String.Join(" ", Columns.Split(" "c).Select(Function(c) If(Row(c).HasValue, Row(c).ToString(), "NULL")))
    End Function

    <Fact>
    Public Sub NewBuildsItsOwnConnectionsFromCKRConnectionInfo()
        ' #KF76 already stands on the test's connection, so MergeKF76 succeeds only on a new one.
        Assert.True(New CKRMOT.CKRMOT(ConCom, ConKei).MergeKF76(3))
        ' Without the pool, a connection that closes closes its socket.
        CKRBASELIBRARY.CKRConnectionInfo.ConnectionStringCom = ConnectionStringCom & ";Pooling=false"
        CKRBASELIBRARY.CKRConnectionInfo.ConnectionStringKei = ConnectionStringKei & ";Pooling=false"
        ' Counted before the Using block, so an equal count afterwards shows that disposing closed
        ' every connection this CKRMOT opened. CKRConnectionInfo stays set to these strings after
        ' the test.
        Dim sockets = OpenSockets()
        Using mot As New CKRMOT.CKRMOT()
            Assert.True(mot.MergeKF76(3))
            Assert.True(mot.MakeMot())
            Assert.True(mot.MakeKOJKAM(3))
            Assert.True(mot.DropKF76())
            Assert.True(mot.DropMOT())
            Assert.True(mot.DropKOJKAM())
        End Using
        Assert.Equal(sockets, OpenSockets())
    End Sub

    <Fact>
    Public Sub NewWithConnectionsBuildsTheTablesOnTheCallersConnection()
        ' One row through ConKei proves #KF76 was built in the caller's own session and not in a
        ' new one.
        Insert("ckrkei.kf76", "伝票No", 1, "月数", 1, "削除FLG", 1)
        Assert.True(New CKRMOT.CKRMOT(ConCom, ConKei).MergeKF76(3))
        Assert.Single(Rows(ConKei, "#KF76", "伝票No"))
    End Sub

    <Fact>
    Public Sub MergeKF76TurnsSlipsIntoEntries()
        ' Slip 2 in kf71 becomes debit 501, taxed, against credit 301 for supplier 42. The credit
        ' is 10000 + 600 outer tax = 11000, and inner tax is not added. Slip 3 in kf72 is the
        ' mirror image. Both get 仕訳伝票番号 0. Note that kf71 and kf72 spell their delete flag in
        ' full-width letters.
        Insert("ckrkei.kf76", "伝票No", 1, "月数", 1, "削除FLG", 1, "借方科目コード", 501, "借方金額", 500, "仕訳伝票番号", 77)
        Insert("ckrkei.kf71", "伝票No", 2, "月数", 1, "削除ＦＬＧ", 1, "科目コード", 501, "補助コード", 5, "未成工事支出金内訳", 503, "金額", 10000,
               "外税消費税", 600, "内税消費税", 400, "消費税取引区分", 1, "税率区分", 8, "未払科目コード", 301, "業者コード", 42)
        Insert("ckrkei.kf72", "伝票No", 3, "月数", 1, "削除ＦＬＧ", 1, "科目コード", 501, "補助コード", 5, "未成工事支出金内訳", 503, "金額", 10000,
               "外税消費税", 600, "内税消費税", 400, "消費税取引区分", 1, "税率区分", 8, "未払科目コード", 301, "業者コード", 42)
        Assert.True(New CKRMOT.CKRMOT(ConCom, ConKei).MergeKF76(3))
        Dim rows = Db.Rows(ConKei, "#KF76", "伝票No")
        Const Debit = "借方科目コード 借方補助コード 借方未成工事内訳 借方金額 借方外税消費税 借方内税消費税 借方消費税取引区分 借方税率区分"
        Const Credit = "貸方科目コード 貸方補助コード 貸方未成工事内訳 貸方金額 貸方外税消費税 貸方内税消費税 貸方消費税取引区分 貸方率区分"
        Assert.Equal("501 500 77", Text(rows(0), "借方科目コード 借方金額 仕訳伝票番号"))
        Assert.Equal("501 5 503 10000 600 400 1 8", Text(rows(1), Debit))
        Assert.Equal("301 42 0 11000 0 0 0 0", Text(rows(1), Credit))
        Assert.Equal("301 42 0 11000 0 0 0 0", Text(rows(2), Debit))
        Assert.Equal("501 5 503 10000 600 400 1 8", Text(rows(2), Credit))
        Assert.Equal({0L, 0L}, {rows(1)("仕訳伝票番号").Value, rows(2)("仕訳伝票番号").Value})
    End Sub

    <Fact>
    Public Sub MergeKF76KeepsOnlyLiveRowsUpToTheMonth()
        ' Kept: 1 (month 0, flag 2), 4 (month 3, flag 1) and 6 (month 3, flag 2). Dropped: 2
        ' (month 4 is after 3), 3 (flag 0), 5 (flag 3) and 7 (month -1).
        Insert("ckrkei.kf76", "伝票No", 1, "月数", 0, "削除FLG", 2)
        Insert("ckrkei.kf76", "伝票No", 2, "月数", 4, "削除FLG", 1)
        Insert("ckrkei.kf76", "伝票No", 3, "月数", 3, "削除FLG", 0)
        Insert("ckrkei.kf71", "伝票No", 4, "月数", 3, "削除ＦＬＧ", 1)
        Insert("ckrkei.kf71", "伝票No", 5, "月数", 2, "削除ＦＬＧ", 3)
        Insert("ckrkei.kf72", "伝票No", 6, "月数", 3, "削除ＦＬＧ", 2)
        Insert("ckrkei.kf72", "伝票No", 7, "月数", -1, "削除ＦＬＧ", 1)
        Assert.True(New CKRMOT.CKRMOT(ConCom, ConKei).MergeKF76(3))
        Assert.Equal({1L, 4L, 6L}, Db.Rows(ConKei, "#KF76", "伝票No").Select(Function(r) r("伝票No").Value))
    End Sub

    <Fact>
    Public Sub MakeMotSplitsAnEntryIntoBalancedLines()
        ' Expected lines: 501 for 10000, then the outer tax of 1000 on 901 under class 90
        ' (transaction class 1), both debit against 301. The credit is 301 for 11000. Only the
        ' main line keeps the job and work type, and the two sides each total 11000.
        FixedTaxAccounts()
        Insert("ckrkei.kf71", "月数", 3, "削除ＦＬＧ", 1, "科目コード", 501, "未払科目コード", 301, "金額", 10000, "外税消費税", 1000,
               "消費税取引区分", 1, "消費税課税区分", 10, "工事コード", 10, "工種コード", 20)
        Dim mot As New CKRMOT.CKRMOT(ConCom, ConKei)
        Assert.True(mot.MergeKF76(3))
        Assert.True(mot.MakeMot())
        Dim rows = Db.Rows(ConKei, "#MOT", "貸借発生, 科目コード")
        Const Columns = "貸借発生 科目コード 金額 消費税課税区分 外税消費税 内税消費税 工事コード 工種コード 相手科目コード"
        Assert.Equal({"1 501 10000 10 1000 0 10 20 301", "1 901 1000 90 0 0 0 0 301", "2 301 11000 0 0 0 0 0 501"},
                     rows.Select(Function(r) Text(r, Columns)))
        Assert.Equal(rows.Where(Function(r) r("貸借発生") = 1).Sum(Function(r) r("金額")), rows.Where(Function(r) r("貸借発生") = 2).Sum(Function(r) r("金額")))
    End Sub

    <Fact>
    Public Sub TaxLinesFollowTheTransactionClassOnEachSide()
        ' Tax lines: slip 1 (class 2, outer 500) goes to debit 902, and slip 2 (class 1, inner
        ' 300) goes to credit 901. Slip 4 has no tax and slip 5 has class 3, so neither gives a
        ' tax line.
        FixedTaxAccounts()
        Insert("ckrkei.kf71", "伝票No", 1, "月数", 1, "削除ＦＬＧ", 1, "科目コード", 501, "未払科目コード", 301, "金額", 5000, "外税消費税", 500, "消費税取引区分", 2)
        Insert("ckrkei.kf72", "伝票No", 2, "月数", 1, "削除ＦＬＧ", 1, "科目コード", 501, "未払科目コード", 301, "金額", 3000, "内税消費税", 300, "消費税取引区分", 1)
        Insert("ckrkei.kf72", "伝票No", 3, "月数", 1, "削除ＦＬＧ", 1, "科目コード", 501, "未払科目コード", 301, "金額", 2000, "外税消費税", 200, "消費税取引区分", 2)
        Insert("ckrkei.kf71", "伝票No", 4, "月数", 1, "削除ＦＬＧ", 1, "科目コード", 501, "未払科目コード", 301, "金額", 4000, "消費税取引区分", 1)
        Insert("ckrkei.kf71", "伝票No", 5, "月数", 1, "削除ＦＬＧ", 1, "科目コード", 501, "未払科目コード", 301, "金額", 1000, "外税消費税", 100, "消費税取引区分", 3)
        Dim mot As New CKRMOT.CKRMOT(ConCom, ConKei)
        Assert.True(mot.MergeKF76(3))
        Assert.True(mot.MakeMot())
        Dim taxLines = Db.Rows(ConKei, "#MOT", "伝票No").Where(Function(r) r("消費税課税区分") = 90)
        Assert.Equal({"1 1 902 500", "2 2 901 300", "3 2 902 200"}, taxLines.Select(Function(r) Text(r, "伝票No 貸借発生 科目コード 金額")))
    End Sub

    <Fact>
    Public Sub MakeMotDropsLinesWithoutAnAccount()
        ' Only 901 is registered, so slip 1's class-2 tax line has no 902 and is dropped. Slip 2
        ' has no credit account, so only its debit line stays.
        Insert("ckrkei.kf04", "固定科目No", 1, "内部科目コード", 901)
        Insert("ckrkei.kf71", "伝票No", 1, "月数", 1, "削除ＦＬＧ", 1, "科目コード", 501, "未払科目コード", 301, "金額", 1000, "外税消費税", 100, "消費税取引区分", 2)
        Insert("ckrkei.kf76", "伝票No", 2, "月数", 1, "削除FLG", 1, "借方科目コード", 502, "借方金額", 700)
        Dim mot As New CKRMOT.CKRMOT(ConCom, ConKei)
        Assert.True(mot.MergeKF76(3))
        Assert.True(mot.MakeMot())
        Assert.Equal({"1 1 501", "1 2 301", "2 1 502"}, Db.Rows(ConKei, "#MOT", "伝票No, 貸借発生").Select(Function(r) Text(r, "伝票No 貸借発生 科目コード")))
    End Sub

    <Fact>
    Public Sub MakeKOJKAMBuildsOneRowPerJobWorkTypeAndAccount()
        ' 完金00 = 500 - 200 = 300 and 未金00 = 70 - 20 = 50, both taken from kf80. 完金03 = 10000 -
        ' 4000 = 6000. Month 2 has no entries, so it stays NULL. Accounts with input class 3, 4 or
        ' 5 get rows; 504 with class 6 does not.
        Insert("ckrcom.kf22", "工事コード", 10, "登録月数", 3)
        Insert("ckrcom.kf22", "工事コード", 11, "登録月数", 4)
        Insert("ckrcom.kf23", "工事コード", 10, "工種コード", 20, "品名コード", " ")
        Insert("ckrcom.kf23", "工事コード", 10, "工種コード", 21, "品名コード", "X")
        Account(501, 1, 3, 0)
        Account(502, 2, 4, 0)
        Account(503, 1, 5, 0)
        Account(504, 1, 6, 0)
        Insert("ckrkei.kf80", "工事コード", 10, "工種コード", 20, "内部科目コード", 501, "借方", 500, "貸方", 200, "消費税", 30,
               "借方未成", 70, "貸方未成", 20, "消費税未成", 5)
        Entry(3, 501, 600, 10000, DebitBreakdown:=501)
        Entry(3, 600, 501, 4000, CreditBreakdown:=501)
        RunSteps(3)
        Dim rows = Db.Rows(ConKei, "#KOJKAM", "工事コード, 工種コード, 科目コード")
        Assert.Equal({"10 20 501 5010", "10 20 502 5020", "10 20 503 5030"}, rows.Select(Function(r) Text(r, "工事コード 工種コード 科目コード 外部科目コード")))
        Assert.Equal("300 30 NULL 6000", Text(rows(0), "完金00 完税00 完金02 完金03"))
        Assert.Equal("50 5 NULL 6000", Text(rows(0), "未金00 未税00 未金02 未金03"))
    End Sub

    <Fact>
    Public Sub MonthColumnsFollowTheElementRulesAndTheDebitCreditSigns()
        ' 502 is a credit account: 300 - 1000 = -700. 701 counts only against 990: 1000 - 400 =
        ' 600, and its month-2 entry is left out. 801 gets 0 in month 1, because its entry against
        ' 990 counts for nothing. In month 2 it is 300 - 1000 = -700.
        Job()
        Account(502, 2, 3, 0)
        Account(701, 1, 3, 7)
        Account(801, 1, 3, 8)
        Account(990, 1, 0, 9)
        Entry(1, 502, 600, 1000)
        Entry(1, 600, 502, 300)
        ' 7: only against a 9, with debit adding.
        Entry(1, 701, 990, 1000)
        Entry(1, 990, 701, 400)
        Entry(2, 701, 600, 1000)
        ' 8: nothing against a 9, else debit subtracts.
        Entry(1, 801, 990, 1000)
        Entry(2, 801, 600, 1000)
        Entry(2, 600, 801, 300)
        RunSteps(3)
        Assert.Equal({"502 -700 NULL", "701 600 NULL", "801 0 -700"}, Db.Rows(ConKei, "#KOJKAM", "科目コード").Select(Function(r) Text(r, "科目コード 完金01 完金02")))
    End Sub

    <Fact>
    Public Sub UnfinishedColumnsGroupByBreakdownAndCountSuspenseDebitsNegative()
        ' The debit on 600 with breakdown 503 lands under 503 as 2000. The suspense account 701
        ' gets -3000 from its debit and +1000 from its credit, -2000 in all, and its 300 tax
        ' becomes -300.
        Job()
        Account(503, 1, 5, 0)
        Account(701, 1, 3, 7)
        Entry(2, 600, 601, 2000, DebitBreakdown:=503)
        Insert("ckrkei.kf76", "月数", 2, "削除FLG", 1, "借方科目コード", 701, "借方金額", 3000, "借方外税消費税", 300, "借方工事コード", 10, "借方工種コード", 20,
               "貸方科目コード", 600, "貸方金額", 3300)
        Entry(2, 600, 701, 1000)
        RunSteps(3)
        Assert.Equal({"503 NULL 2000 0", "701 NULL -2000 -300"}, Db.Rows(ConKei, "#KOJKAM", "科目コード").Select(Function(r) Text(r, "科目コード 完金02 未金02 未税02")))
    End Sub

    <Fact>
    Public Sub AStepThatFailsShowsTheErrorAndReturnsFalse()
        ' CkrMessage writes to standard error, so capturing it shows the message each failing step
        ' reports.
        Dim stderr As New StringWriter
        Console.SetError(stderr)
        Try
            Dim mot As New CKRMOT.CKRMOT(ConCom, ConKei)
            Assert.False(mot.MakeMot())
            Assert.Contains("""#KF76"" does not exist", stderr.ToString())
            ' The second MergeKF76 runs on the same session, where #KF76 now exists, so it fails.
            Assert.True(mot.MergeKF76(3))
            Assert.False(mot.MergeKF76(3))
            Assert.Contains("""#KF76"" already exists", stderr.ToString())
        Finally
            ' Puts a writer to the real standard error back, so later tests do not write into this
            ' StringWriter.
            Console.SetError(New StreamWriter(Console.OpenStandardError()) With {.AutoFlush = True})
        End Try
    End Sub

    <Fact>
    Public Sub DropStepsRemoveTheirTables()
        ' The drops run on ConKei, the same session RunSteps used, so they find the tables it
        ' built.
        RunSteps(3)
        Dim mot As New CKRMOT.CKRMOT(ConCom, ConKei)
        Assert.True(mot.DropKF76())
        Assert.True(mot.DropMOT())
        Assert.True(mot.DropKOJKAM())
        For Each table In {"#KF76", "#MOT", "#KOJKAM"}
            Assert.ThrowsAny(Of Exception)(Function() ConKei.ExecuteNonQuery("SELECT 1 FROM " & table))
        Next
        ' #KF76 is already gone from this session, so a second drop fails and returns False.
        Assert.False(mot.DropKF76())
    End Sub
End Class
