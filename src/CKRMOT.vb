' Builds a chain of SQL Server temporary tables through the Kei connection, turning slip rows into
' per-construction, per-work-type, per-account balances split by month. MergeKF76 stacks KF76,
' KF71 and KF72 rows into #KF76 in one debit/credit layout. MakeMot splits each of those rows into
' one row per side, plus consumption-tax rows, in #MOT. MakeKOJKAM pairs KF22/KF23 work entries
' with KF10 accounts and joins KF80 totals and #MOT monthly sums onto them, producing #KOJKAM.
' Each step reads the table the previous one made, so the calls must run in that order on one
' database session, and DropKF76, DropMOT and DropKOJKAM remove the tables. Every method hands an
' exception to ShowErrorMessage and returns False instead of throwing.
Imports System.Data.SqlClient
Imports System.Text
Imports CKRBASELIBRARY.CkrConst
Imports CKRBASELIBRARY.CkrBase
Imports CKRBASELIBRARY.CkrMessage
Imports CKRBASELIBRARY.CkrSqlServer
Imports CKRBASELIBRARY.CKRConnectionInfo



''' <summary>
''' The connections sit in Shared fields, so every instance runs its SQL on whichever pair was
''' assigned last. The Own fields only record which pair this instance must close in Dispose. Local
''' temporary tables belong to one SQL Server session, so the whole Merge, Make and Drop sequence
''' must go through the same connection.
''' </summary>
Public Class CKRMOT : Implements IDisposable
    Private CKRObj As New CKRBASELIBRARY.CkrInit
    ''' <summary>
    ''' Shared by every instance and overwritten by either constructor. No method below executes a
    ''' command on it; MakeKOJKAM reaches the common database by three-part names through the Kei
    ''' connection instead.
    ''' </summary>
    Private Shared m_clsConCom As COMLIBRARY.DataConnection
    ''' <summary>
    ''' Every query and DROP in this class runs here. #KF76, #MOT and #KOJKAM are local temporary
    ''' tables, so each method sees the others' tables only while this field keeps pointing at the
    ''' same open session.
    ''' </summary>
    Private Shared m_clsConKei As COMLIBRARY.DataConnection
    ''' <summary>
    ''' The connections that New() made, which Dispose closes. Nothing when the caller's are used.
    ''' </summary>
    Private m_clsOwnCom As COMLIBRARY.DataConnection
    Private m_clsOwnKei As COMLIBRARY.DataConnection

    ''' <summary>
    ''' Builds new connections from CKRConnectionInfo and replaces the shared ones. Dispose closes them.
    ''' </summary>
    Public Sub New()
        ' Replacing the shared field here means any instance created earlier now also sends its
        ' queries through this new connection.
        m_clsConCom = New COMLIBRARY.DataConnection(CKRConnectionInfo.ConnectionStringCom)
        m_clsConKei = New COMLIBRARY.DataConnection(CKRConnectionInfo.ConnectionStringKei)
        ' A second reference lets Dispose close exactly the pair built here, even after another
        ' instance has replaced the shared fields.
        m_clsOwnCom = m_clsConCom
        m_clsOwnKei = m_clsConKei
    End Sub
    ''' <summary>
    ''' Uses connections the caller already holds. The Own fields stay Nothing, so Dispose leaves
    ''' these connections open and the caller remains responsible for closing them.
    ''' </summary>
    Public Sub New(ByRef ConCom As COMLIBRARY.DataConnection, ByRef ConKei As COMLIBRARY.DataConnection)
        ' Assigning the shared fields also redirects every other live instance to the caller's
        ' connections.
        m_clsConCom = ConCom
        m_clsConKei = ConKei
    End Sub


    ''' <summary>
    ''' Creates #KF76 by stacking KF76 rows with KF71 and KF72 rows reshaped into the same
    ''' debit/credit columns. It keeps only rows whose 削除FLG is 1 or 2 and whose 月数 lies from 0 to
    ''' ShoriMonth inclusive; for ShoriMonth 3, months 0 to 3 stay and month 4 is left out. Returns
    ''' True once the statement has run and False after any exception. A second run on the same
    ''' session fails because SELECT INTO cannot create an existing table, so DropKF76 must come
    ''' first.
    ''' </summary>
    Public Function MergeKF76(ByVal ShoriMonth As Integer) As Boolean
        Try
            ' Each clause is appended with AppendLine, so every piece ends in a line break and
            ' tokens on adjacent pieces never run together.
            Dim sbSql As New StringBuilder
            With sbSql
                .AppendLine("SELECT *")
                ' SELECT INTO creates the temporary table with the names and types of the combined
                ' result, so #KF76's shape follows KF76's own columns.
                .AppendLine("INTO #KF76")
                .AppendLine("FROM (")
                ' KF76.* fixes the column names and their order for the whole UNION ALL. The KF71
                ' and KF72 branches are matched by position, not by their aliases, so their lists
                ' must keep the same count and order as KF76's columns, or the union fails or
                ' places values in the wrong column.
                .AppendLine("SELECT KF76.*")
                .AppendLine("FROM KF76")
                ' UNION ALL keeps every row, so an entry present in more than one source table
                ' appears once per source.
                .AppendLine("UNION ALL")
                .AppendLine("SELECT")
                ' KF71 rows put their own account, sub-code, uncompleted-work breakdown, tax
                ' fields, 工事コード and 工種コード on the debit side. The payable account 未払科目コード and the
                ' 業者コード go on the credit side.
                .AppendLine("KF71.データ区分 AS データ区分,")
                .AppendLine("KF71.月数 AS 月数,")
                .AppendLine("KF71.伝票No AS 伝票No,")
                .AppendLine("KF71.伝票日付 AS 伝票日付,")
                .AppendLine("KF71.品名コード AS 品名摘要コード,")
                .AppendLine("KF71.品名 AS 品名摘要名,")
                .AppendLine("KF71.科目コード AS 借方科目コード,")
                .AppendLine("KF71.補助コード AS 借方補助コード,")
                .AppendLine("KF71.未成工事支出金内訳 AS 借方未成工事内訳,")
                ' Fields KF71 has no value for are filled with literal 0 so each row still lines
                ' up column for column with KF76.
                .AppendLine("0 AS 借方発注者コード,")
                .AppendLine("KF71.金額 AS 借方金額,")
                .AppendLine("KF71.消費税取引区分 AS 借方消費税取引区分,")
                .AppendLine("KF71.消費税課税区分 AS 借方消費税課税区分,")
                .AppendLine("KF71.消費税課税区分修正 AS 借方消費税課税区分修正,")
                .AppendLine("KF71.事業区分 AS 借方事業区分,")
                .AppendLine("KF71.税率区分 AS 借方税率区分,")
                .AppendLine("KF71.新旧区分 AS 借方新旧区分,")
                .AppendLine("KF71.外税消費税 AS 借方外税消費税,")
                .AppendLine("KF71.内税消費税 AS 借方内税消費税,")
                .AppendLine("KF71.工事コード AS 借方工事コード,")
                .AppendLine("KF71.工種コード AS 借方工種コード,")
                .AppendLine("KF71.未払科目コード AS 貸方科目コード,")
                .AppendLine("KF71.業者コード AS 貸方補助コード,")
                .AppendLine("0 AS 貸方未成工事内訳,")
                .AppendLine("0 AS 貸方発注者コード,")
                ' The credit amount includes both taxes, while the debit amount stays net and
                ' carries the taxes in the debit tax columns. For 金額 1000, 外税消費税 100 and 内税消費税 0,
                ' the debit is 1000 and the credit 1100. When 消費税取引区分 is 1 or 2, MakeMot adds a
                ' 100 debit tax row so both sides total 1100.
                .AppendLine("KF71.金額 + KF71.内税消費税 + KF71.外税消費税 AS 貸方金額,")
                .AppendLine("0 AS 貸方消費税取引区分,")
                .AppendLine("0 AS 貸方消費税課税区分,")
                .AppendLine("0 AS 貸方消費税課税区分修正,")
                .AppendLine("0 AS 貸方事業区分,")
                .AppendLine("0 AS 貸方率区分,")
                .AppendLine("0 AS 貸方新旧区分,")
                .AppendLine("0 AS 貸方外税消費税,")
                .AppendLine("0 AS 貸方内税消費税,")
                .AppendLine("0 AS 貸方工事コード,")
                .AppendLine("0 AS 貸方工種コード,")
                .AppendLine("0 AS 数量,")
                .AppendLine("0 AS 単価,")
                ' KF71 and KF72 spell 削除ＦＬＧ with full-width letters. Union names come from KF76.*,
                ' so the half-width 削除FLG used in the WHERE below must be KF76's column name; this
                ' alias does not set it.
                .AppendLine("KF71.削除ＦＬＧ AS 削除FLG,")
                .AppendLine("KF71.業種コード AS 借方業種コード,")
                .AppendLine("0 AS 貸方業種コード,")
                ' 仕訳伝票番号 is 0 for every KF71 and KF72 row, so only KF76 rows bring a real value
                ' into #MOT.
                .AppendLine("0 AS 仕訳伝票番号")
                .AppendLine("FROM KF71")
                .AppendLine("UNION ALL")
                ' KF72 rows mirror KF71. The payable account and 業者コード go on the debit side with
                ' the tax-inclusive amount. The row's own account, sub-code, breakdown and tax
                ' fields go on the credit side.
                .AppendLine("SELECT")
                .AppendLine("KF72.データ区分 AS データ区分,")
                .AppendLine("KF72.月数 AS 月数,")
                .AppendLine("KF72.伝票No AS 伝票No,")
                .AppendLine("KF72.伝票日付 AS 伝票日付,")
                .AppendLine("KF72.品名コード AS 品名摘要コード,")
                .AppendLine("KF72.品名 AS 品名摘要名,")
                .AppendLine("KF72.未払科目コード AS 借方科目コード,")
                .AppendLine("KF72.業者コード AS 借方補助コード,")
                .AppendLine("0 AS 借方未成工事内訳,")
                .AppendLine("0 AS 借方発注者コード,")
                ' Gross amount on the debit side: 金額 800 with 内税消費税 80 and 外税消費税 0 gives a debit
                ' of 880 and a credit of 800, and the 80 stays in the credit tax columns.
                .AppendLine("KF72.金額 + KF72.内税消費税 + KF72.外税消費税 AS 借方金額,")
                .AppendLine("0 AS 借方消費税取引区分,")
                .AppendLine("0 AS 借方消費税課税区分,")
                .AppendLine("0 AS 借方消費税課税区分修正,")
                .AppendLine("0 AS 借方事業区分,")
                .AppendLine("0 AS 借方税率区分,")
                .AppendLine("0 AS 借方新旧区分,")
                .AppendLine("0 AS 借方外税消費税,")
                .AppendLine("0 AS 借方内税消費税,")
                .AppendLine("0 AS 借方工事コード,")
                .AppendLine("0 AS 借方工種コード,")
                .AppendLine("KF72.科目コード AS 貸方科目コード,")
                .AppendLine("KF72.補助コード AS 貸方補助コード,")
                .AppendLine("KF72.未成工事支出金内訳 AS 貸方未成工事内訳,")
                .AppendLine("0 AS 貸方発注者コード,")
                ' The net 金額 sits on the credit side. The credit tax columns below feed MakeMot's
                ' credit-side tax rows.
                .AppendLine("KF72.金額 AS 貸方金額,")
                .AppendLine("KF72.消費税取引区分 AS 貸方消費税取引区分,")
                .AppendLine("KF72.消費税課税区分 AS 貸方消費税課税区分,")
                .AppendLine("KF72.消費税課税区分修正 AS 貸方消費税課税区分修正,")
                .AppendLine("KF72.事業区分 AS 貸方事業区分,")
                .AppendLine("KF72.税率区分 AS 貸方率区分,")
                .AppendLine("KF72.新旧区分 AS 貸方新旧区分,")
                .AppendLine("KF72.外税消費税 AS 貸方外税消費税,")
                .AppendLine("KF72.内税消費税 AS 貸方内税消費税,")
                .AppendLine("KF72.工事コード AS 貸方工事コード,")
                .AppendLine("KF72.工種コード AS 貸方工種コード,")
                .AppendLine("0 AS 数量,")
                .AppendLine("0 AS 単価,")
                .AppendLine("KF72.削除ＦＬＧ AS 削除FLG,")
                .AppendLine("0 AS 借方業種コード,")
                .AppendLine("KF72.業種コード AS 貸方業種コード,")
                .AppendLine("0 AS 仕訳伝票番号")
                .AppendLine("FROM KF72")
                ' The derived table is named #KF76 only so the WHERE clause can refer to it. The
                ' temporary table of the same name is created from the filtered result.
                .AppendLine(") AS #KF76")
                ' ShoriMonth is an Integer, so only plain digits reach the SQL. A negative value
                ' makes the BETWEEN range empty, and #KF76 is then created with no rows. Negative
                ' 月数 values are never kept.
                .AppendFormat("WHERE #KF76.削除FLG IN(1, 2) AND #KF76.月数 BETWEEN 0 AND {0}", ShoriMonth)
            End With
            
            ' Running the statement also creates #KF76 in the Kei session. MakeMot finds it only
            ' there.
            m_clsConKei.ExecuteNonQuery(sbSql.ToString)

        Catch ex As Exception
            ' Any failure, including an existing #KF76, goes to ShowErrorMessage and becomes
            ' False. Callers must check the result because nothing is rethrown.
            ShowErrorMessage(ex)
            Return False
        End Try
        Return True

    End Function
    ''' <summary>
    ''' Expands every #KF76 row into single-sided #MOT rows: a debit row marked 貸借発生 1 and a credit
    ''' row marked 2, each holding the other side's fields in the 相手 columns, plus up to two tax
    ''' rows. MergeKF76 must have run on the same session. For a row with debit account A 1000,
    ''' credit account B 1100, 借方消費税取引区分 1 and 借方外税消費税 100, #MOT gets (1, A, 1000), (2, B, 1100) and
    ''' (1, KF04 No 1 account, 100).
    ''' </summary>
    Public Function MakeMot() As Boolean
        Try
            Dim sbSql As New StringBuilder
            With sbSql
                .AppendLine("SELECT *")
                ' #MOT takes its column names from the first branch. Like #KF76, it must not
                ' already exist in the session.
                .AppendLine("INTO #MOT")
                .AppendLine("FROM (")
                ' First branch: the debit side of each #KF76 row becomes a row of its own.
                .AppendLine("SELECT")
                .AppendLine("#KF76.データ区分 AS データ区分,")
                .AppendLine("#KF76.月数 AS 月数,")
                .AppendLine("#KF76.伝票No AS 伝票No,")
                .AppendLine("#KF76.仕訳伝票番号 AS 仕訳伝票番号,")
                .AppendLine("#KF76.伝票日付 AS 伝票日付,")
                .AppendLine("#KF76.品名摘要名 AS 品名摘要名,")
                ' 貸借発生 1 marks a debit row. MakeKOJKAM chooses the sign of 金額 from it.
                .AppendLine("1 AS 貸借発生,")
                .AppendLine("#KF76.借方科目コード AS 科目コード,")
                .AppendLine("#KF76.借方補助コード AS 補助コード,")
                .AppendLine("#KF76.借方未成工事内訳 AS 未成工事内訳,")
                .AppendLine("#KF76.借方発注者コード AS 発注者コード,")
                .AppendLine("#KF76.借方金額 AS 金額,")
                .AppendLine("#KF76.借方消費税取引区分 AS 消費税取引区分,")
                .AppendLine("#KF76.借方消費税課税区分 AS 消費税課税区分,")
                .AppendLine("#KF76.借方事業区分 AS 事業区分,")
                .AppendLine("#KF76.借方税率区分 AS 税率区分,")
                .AppendLine("#KF76.借方新旧区分 AS 新旧区分,")
                .AppendLine("#KF76.借方外税消費税 AS 外税消費税,")
                .AppendLine("#KF76.借方内税消費税 AS 内税消費税,")
                .AppendLine("#KF76.借方工事コード AS 工事コード,")
                .AppendLine("#KF76.借方工種コード AS 工種コード,")
                ' The counter side is kept on every row, so grouping by the row's own account can
                ' still inspect the other account, as MakeKOJKAM does through KF10A.
                .AppendLine("#KF76.貸方科目コード AS 相手科目コード,")
                .AppendLine("#KF76.貸方補助コード AS 相手補助コード,")
                .AppendLine("#KF76.貸方未成工事内訳 AS 相手未成工事内訳,")
                .AppendLine("#KF76.貸方発注者コード AS 相手発注者コード,")
                .AppendLine("#KF76.貸方金額 AS 相手金額,")
                .AppendLine("#KF76.貸方消費税取引区分 AS 相手消費税取引区分,")
                .AppendLine("#KF76.貸方消費税課税区分 AS 相手消費税課税区分,")
                .AppendLine("#KF76.貸方事業区分 AS 相手事業区分,")
                .AppendLine("#KF76.貸方率区分 AS 相手税率区分,")
                .AppendLine("#KF76.貸方新旧区分 AS 相手新旧区分,")
                .AppendLine("#KF76.貸方外税消費税 AS 相手外税消費税,")
                .AppendLine("#KF76.貸方内税消費税 AS 相手内税消費税,")
                .AppendLine("#KF76.貸方工事コード AS 相手工事コード,")
                .AppendLine("#KF76.貸方工種コード AS 相手工種コード,")
                .AppendLine("#KF76.借方業種コード AS 業種コード,")
                .AppendLine("#KF76.貸方業種コード AS 相手業種コード")
                ' Every branch reads #KF76, so it must exist on this connection's session.
                .AppendLine("FROM #KF76")
                .AppendLine("UNION ALL")
                ' Second branch: the same #KF76 row seen from the credit side, with debit and
                ' credit swapped between the own and 相手 columns.
                .AppendLine("SELECT")
                .AppendLine("#KF76.データ区分 AS データ区分,")
                .AppendLine("#KF76.月数 AS 月数,")
                .AppendLine("#KF76.伝票No AS 伝票No,")
                .AppendLine("#KF76.仕訳伝票番号 AS 仕訳伝票番号,")
                .AppendLine("#KF76.伝票日付 AS 伝票日付,")
                .AppendLine("#KF76.品名摘要名 AS 品名摘要名,")
                ' 貸借発生 2 marks the credit row. Together with the first branch, each #KF76 row
                ' yields exactly two side rows before the filter.
                .AppendLine("2 AS 貸借発生,")
                .AppendLine("#KF76.貸方科目コード AS 科目コード,")
                .AppendLine("#KF76.貸方補助コード AS 補助コード,")
                .AppendLine("#KF76.貸方未成工事内訳 AS 未成工事内訳,")
                .AppendLine("#KF76.貸方発注者コード AS 発注者コード,")
                .AppendLine("#KF76.貸方金額 AS 金額,")
                .AppendLine("#KF76.貸方消費税取引区分 AS 消費税取引区分,")
                .AppendLine("#KF76.貸方消費税課税区分 AS 消費税課税区分,")
                .AppendLine("#KF76.貸方事業区分 AS 事業区分,")
                .AppendLine("#KF76.貸方率区分 AS 税率区分,")
                .AppendLine("#KF76.貸方新旧区分 AS 新旧区分,")
                .AppendLine("#KF76.貸方外税消費税 AS 外税消費税,")
                .AppendLine("#KF76.貸方内税消費税 AS 内税消費税,")
                .AppendLine("#KF76.貸方工事コード AS 工事コード,")
                .AppendLine("#KF76.貸方工種コード AS 工種コード,")
                .AppendLine("#KF76.借方科目コード AS 相手科目コード,")
                .AppendLine("#KF76.借方補助コード AS 相手補助コード,")
                .AppendLine("#KF76.借方未成工事内訳 AS 相手未成工事内訳,")
                .AppendLine("#KF76.借方発注者コード AS 相手発注者コード,")
                .AppendLine("#KF76.借方金額 AS 相手金額,")
                .AppendLine("#KF76.借方消費税取引区分 AS 相手消費税取引区分,")
                .AppendLine("#KF76.借方消費税課税区分 AS 相手消費税課税区分,")
                .AppendLine("#KF76.借方事業区分 AS 相手事業区分,")
                .AppendLine("#KF76.借方税率区分 AS 相手税率区分,")
                .AppendLine("#KF76.借方新旧区分 AS 相手新旧区分,")
                .AppendLine("#KF76.借方外税消費税 AS 相手外税消費税,")
                .AppendLine("#KF76.借方内税消費税 AS 相手内税消費税,")
                .AppendLine("#KF76.借方工事コード AS 相手工事コード,")
                .AppendLine("#KF76.借方工種コード AS 相手工種コード,")
                .AppendLine("#KF76.貸方業種コード AS 業種コード,")
                .AppendLine("#KF76.借方業種コード AS 相手業種コード")
                .AppendLine("FROM #KF76")
                .AppendLine("UNION ALL")
                ' Third branch: debit-side tax rows.
                .AppendLine("SELECT")
                .AppendLine("#KF76.データ区分 AS データ区分,")
                .AppendLine("#KF76.月数 AS 月数,")
                .AppendLine("#KF76.伝票No AS 伝票No,")
                .AppendLine("#KF76.仕訳伝票番号 AS 仕訳伝票番号,")
                .AppendLine("#KF76.伝票日付 AS 伝票日付,")
                .AppendLine("#KF76.品名摘要名 AS 品名摘要名,")
                ' The debit-side tax row is a debit row as well, so it adds to the same side as
                ' the net debit amount.
                .AppendLine("1 AS 貸借発生,")
                ' The scalar subquery takes the account for 固定科目No 1 from KF04. If KF04 has no
                ' such row, the account is NULL and the final WHERE removes the tax row. If it has
                ' several, the statement fails and the method returns False.
                .AppendLine("(SELECT 内部科目コード FROM KF04 WHERE KF04.固定科目No = 1) AS 科目コード,")
                .AppendLine("0 AS 補助コード,")
                .AppendLine("0 AS 未成工事内訳,")
                .AppendLine("0 AS 発注者コード,")
                ' The row carries both debit taxes added together; 内税 30 and 外税 70 give a tax row
                ' of 100.
                .AppendLine("#KF76.借方内税消費税 + #KF76.借方外税消費税 AS 金額,")
                .AppendLine("0 AS 消費税取引区分,")
                ' Tax rows get the literal 90 here and zeros in their own tax columns. In
                ' MakeKOJKAM they therefore add to the amount sums but not to the tax sums.
                .AppendLine("90 AS 消費税課税区分,")
                .AppendLine("0 AS 事業区分,")
                .AppendLine("0 AS 税率区分,")
                .AppendLine("0 AS 新旧区分,")
                .AppendLine("0 AS 外税消費税,")
                .AppendLine("0 AS 内税消費税,")
                .AppendLine("0 AS 工事コード,")
                .AppendLine("0 AS 工種コード,")
                ' The counter columns come from the credit side, as in the debit branch, so the
                ' tax row points to the same counter account as the net entry.
                .AppendLine("#KF76.貸方科目コード AS 相手科目コード,")
                .AppendLine("#KF76.貸方補助コード AS 相手補助コード,")
                .AppendLine("#KF76.貸方未成工事内訳 AS 相手未成工事内訳,")
                .AppendLine("#KF76.貸方発注者コード AS 相手発注者コード,")
                .AppendLine("#KF76.貸方金額 AS 相手金額,")
                .AppendLine("#KF76.貸方消費税取引区分 AS 相手消費税取引区分,")
                .AppendLine("#KF76.貸方消費税課税区分 AS 相手消費税課税区分,")
                .AppendLine("#KF76.貸方事業区分 AS 相手事業区分,")
                .AppendLine("#KF76.貸方率区分 AS 相手税率区分,")
                .AppendLine("#KF76.貸方新旧区分 AS 相手新旧区分,")
                .AppendLine("#KF76.貸方外税消費税 AS 相手外税消費税,")
                .AppendLine("#KF76.貸方内税消費税 AS 相手内税消費税,")
                .AppendLine("#KF76.貸方工事コード AS 相手工事コード,")
                .AppendLine("#KF76.貸方工種コード AS 相手工種コード,")
                .AppendLine("#KF76.借方業種コード AS 業種コード,")
                .AppendLine("#KF76.貸方業種コード AS 相手業種コード")
                .AppendLine("FROM #KF76")
                ' Only a debit side with 取引区分 1 and some non-zero tax gets this row. Sides with
                ' any 取引区分 other than 1 or 2 never get a tax row, whatever their tax columns hold.
                .AppendLine("WHERE #KF76.借方消費税取引区分 = 1 AND (#KF76.借方外税消費税 != 0 OR #KF76.借方内税消費税 != 0)")
                .AppendLine("UNION ALL")
                .AppendLine("SELECT")
                .AppendLine("#KF76.データ区分 AS データ区分,")
                .AppendLine("#KF76.月数 AS 月数,")
                .AppendLine("#KF76.伝票No AS 伝票No,")
                .AppendLine("#KF76.仕訳伝票番号 AS 仕訳伝票番号,")
                .AppendLine("#KF76.伝票日付 AS 伝票日付,")
                .AppendLine("#KF76.品名摘要名 AS 品名摘要名,")
                .AppendLine("1 AS 貸借発生,")
                ' Same as the previous branch but for 借方消費税取引区分 2, which uses KF04's 固定科目No 2
                ' account.
                .AppendLine("(SELECT 内部科目コード FROM KF04 WHERE KF04.固定科目No = 2) AS 科目コード,")
                .AppendLine("0 AS 補助コード,")
                .AppendLine("0 AS 未成工事内訳,")
                .AppendLine("0 AS 発注者コード,")
                .AppendLine("#KF76.借方内税消費税 + #KF76.借方外税消費税 AS 金額,")
                .AppendLine("0 AS 消費税取引区分,")
                .AppendLine("90 AS 消費税課税区分,")
                .AppendLine("0 AS 事業区分,")
                .AppendLine("0 AS 税率区分,")
                .AppendLine("0 AS 新旧区分,")
                .AppendLine("0 AS 外税消費税,")
                .AppendLine("0 AS 内税消費税,")
                .AppendLine("0 AS 工事コード,")
                .AppendLine("0 AS 工種コード,")
                .AppendLine("#KF76.貸方科目コード AS 相手科目コード,")
                .AppendLine("#KF76.貸方補助コード AS 相手補助コード,")
                .AppendLine("#KF76.貸方未成工事内訳 AS 相手未成工事内訳,")
                .AppendLine("#KF76.貸方発注者コード AS 相手発注者コード,")
                .AppendLine("#KF76.貸方金額 AS 相手金額,")
                .AppendLine("#KF76.貸方消費税取引区分 AS 相手消費税取引区分,")
                .AppendLine("#KF76.貸方消費税課税区分 AS 相手消費税課税区分,")
                .AppendLine("#KF76.貸方事業区分 AS 相手事業区分,")
                .AppendLine("#KF76.貸方率区分 AS 相手税率区分,")
                .AppendLine("#KF76.貸方新旧区分 AS 相手新旧区分,")
                .AppendLine("#KF76.貸方外税消費税 AS 相手外税消費税,")
                .AppendLine("#KF76.貸方内税消費税 AS 相手内税消費税,")
                .AppendLine("#KF76.貸方工事コード AS 相手工事コード,")
                .AppendLine("#KF76.貸方工種コード AS 相手工種コード,")
                .AppendLine("#KF76.借方業種コード AS 業種コード,")
                .AppendLine("#KF76.貸方業種コード AS 相手業種コード")
                .AppendLine("FROM #KF76")
                .AppendLine("WHERE #KF76.借方消費税取引区分 = 2 AND (#KF76.借方外税消費税 != 0 OR #KF76.借方内税消費税 != 0)")
                .AppendLine("UNION ALL")
                .AppendLine("SELECT")
                .AppendLine("#KF76.データ区分 AS データ区分,")
                .AppendLine("#KF76.月数 AS 月数,")
                .AppendLine("#KF76.伝票No AS 伝票No,")
                .AppendLine("#KF76.仕訳伝票番号 AS 仕訳伝票番号,")
                .AppendLine("#KF76.伝票日付 AS 伝票日付,")
                .AppendLine("#KF76.品名摘要名 AS 品名摘要名,")
                ' Credit-side tax rows: 貸借発生 2 with the credit taxes. KF04 No 1 is used for
                ' 貸方消費税取引区分 1 and No 2 for 2. Their 相手 columns come from the debit side.
                .AppendLine("2 AS 貸借発生,")
                .AppendLine("(SELECT 内部科目コード FROM KF04 WHERE KF04.固定科目No = 1) AS 科目コード,")
                .AppendLine("0 AS 補助コード,")
                .AppendLine("0 AS 未成工事内訳,")
                .AppendLine("0 AS 発注者コード,")
                ' Example: 貸方内税消費税 80 and 貸方外税消費税 0 give a credit tax row of 80.
                .AppendLine("#KF76.貸方内税消費税 + #KF76.貸方外税消費税 AS 金額,")
                .AppendLine("0 AS 消費税取引区分,")
                .AppendLine("90 AS 消費税課税区分,")
                .AppendLine("0 AS 事業区分,")
                .AppendLine("0 AS 税率区分,")
                .AppendLine("0 AS 新旧区分,")
                .AppendLine("0 AS 外税消費税,")
                .AppendLine("0 AS 内税消費税,")
                .AppendLine("0 AS 工事コード,")
                .AppendLine("0 AS 工種コード,")
                ' Counter columns come from the debit side, mirroring the credit branch.
                .AppendLine("#KF76.借方科目コード AS 相手科目コード,")
                .AppendLine("#KF76.借方補助コード AS 相手補助コード,")
                .AppendLine("#KF76.借方未成工事内訳 AS 相手未成工事内訳,")
                .AppendLine("#KF76.借方発注者コード AS 相手発注者コード,")
                .AppendLine("#KF76.借方金額 AS 相手金額,")
                .AppendLine("#KF76.借方消費税取引区分 AS 相手消費税取引区分,")
                .AppendLine("#KF76.借方消費税課税区分 AS 相手消費税課税区分,")
                .AppendLine("#KF76.借方事業区分 AS 相手事業区分,")
                .AppendLine("#KF76.借方税率区分 AS 相手税率区分,")
                .AppendLine("#KF76.借方新旧区分 AS 相手新旧区分,")
                .AppendLine("#KF76.借方外税消費税 AS 相手外税消費税,")
                .AppendLine("#KF76.借方内税消費税 AS 相手内税消費税,")
                .AppendLine("#KF76.借方工事コード AS 相手工事コード,")
                .AppendLine("#KF76.借方工種コード AS 相手工種コード,")
                .AppendLine("#KF76.貸方業種コード AS 業種コード,")
                .AppendLine("#KF76.借方業種コード AS 相手業種コード")
                .AppendLine("FROM #KF76")
                .AppendLine("WHERE #KF76.貸方消費税取引区分 = 1 AND (#KF76.貸方外税消費税 != 0 OR #KF76.貸方内税消費税 != 0)")
                .AppendLine("UNION ALL")
                .AppendLine("SELECT")
                .AppendLine("#KF76.データ区分 AS データ区分,")
                .AppendLine("#KF76.月数 AS 月数,")
                .AppendLine("#KF76.伝票No AS 伝票No,")
                .AppendLine("#KF76.仕訳伝票番号 AS 仕訳伝票番号,")
                .AppendLine("#KF76.伝票日付 AS 伝票日付,")
                .AppendLine("#KF76.品名摘要名 AS 品名摘要名,")
                .AppendLine("2 AS 貸借発生,")
                .AppendLine("(SELECT 内部科目コード FROM KF04 WHERE KF04.固定科目No = 2) AS 科目コード,")
                .AppendLine("0 AS 補助コード,")
                .AppendLine("0 AS 未成工事内訳,")
                .AppendLine("0 AS 発注者コード,")
                .AppendLine("#KF76.貸方内税消費税 + #KF76.貸方外税消費税 AS 金額,")
                .AppendLine("0 AS 消費税取引区分,")
                .AppendLine("90 AS 消費税課税区分,")
                .AppendLine("0 AS 事業区分,")
                .AppendLine("0 AS 税率区分,")
                .AppendLine("0 AS 新旧区分,")
                .AppendLine("0 AS 外税消費税,")
                .AppendLine("0 AS 内税消費税,")
                .AppendLine("0 AS 工事コード,")
                .AppendLine("0 AS 工種コード,")
                .AppendLine("#KF76.借方科目コード AS 相手科目コード,")
                .AppendLine("#KF76.借方補助コード AS 相手補助コード,")
                .AppendLine("#KF76.借方未成工事内訳 AS 相手未成工事内訳,")
                .AppendLine("#KF76.借方発注者コード AS 相手発注者コード,")
                .AppendLine("#KF76.借方金額 AS 相手金額,")
                .AppendLine("#KF76.借方消費税取引区分 AS 相手消費税取引区分,")
                .AppendLine("#KF76.借方消費税課税区分 AS 相手消費税課税区分,")
                .AppendLine("#KF76.借方事業区分 AS 相手事業区分,")
                .AppendLine("#KF76.借方税率区分 AS 相手税率区分,")
                .AppendLine("#KF76.借方新旧区分 AS 相手新旧区分,")
                .AppendLine("#KF76.借方外税消費税 AS 相手外税消費税,")
                .AppendLine("#KF76.借方内税消費税 AS 相手内税消費税,")
                .AppendLine("#KF76.借方工事コード AS 相手工事コード,")
                .AppendLine("#KF76.借方工種コード AS 相手工種コード,")
                .AppendLine("#KF76.貸方業種コード AS 業種コード,")
                .AppendLine("#KF76.借方業種コード AS 相手業種コード")
                .AppendLine("FROM #KF76")
                ' With this last branch, a #KF76 row can yield at most four #MOT rows: two side
                ' rows and at most one tax row per side.
                .AppendLine("WHERE #KF76.貸方消費税取引区分 = 2 AND (#KF76.貸方外税消費税 != 0 OR #KF76.貸方内税消費税 != 0)")
                .AppendLine(") AS #MOT")
                ' Removes rows whose own account is 0. Because NULL != 0 is not true in SQL, it
                ' also removes tax rows whose KF04 lookup found no account.
                .AppendLine("WHERE #MOT.科目コード != 0")
            End With

            ' Runs on the Kei connection so #KF76 is visible. #MOT then remains there for
            ' MakeKOJKAM.
            m_clsConKei.ExecuteNonQuery(sbSql.ToString)

        Catch ex As Exception
            ShowErrorMessage(ex)
            Return False
        End Try
        Return True

    End Function
    ''' <summary>
    ''' Creates #KOJKAM: one row for each KF22/KF23 work entry paired with each KF10 account whose
    ''' 工事入力区分 is 3, 4 or 5, widened with balances. 完金00/完税00 and 未金00/未税00 come from KF80 totals;
    ''' 完金01–19, 完税01–19, 未金01–19 and 未税01–19 are #MOT sums per month. MakeMot must have filled #MOT
    ''' on the same session. ShoriMonth here only limits which KF22 entries appear, because
    ''' MergeKF76 already limited the months. Keys with no postings get NULL rather than 0 in the
    ''' balance columns.
    ''' </summary>
    Public Function MakeKOJKAM(ByVal ShoriMonth As Integer) As Boolean
        Try
            Dim sbSql As New StringBuilder
            With sbSql
                .AppendLine("SELECT *")
                ' The temporary table shares its name with the inner derived table but is created
                ' only from the final outer result.
                .AppendLine("INTO #KOJKAM")
                .AppendLine("FROM (")
                .AppendLine("SELECT")
                ' The base row's own columns form the key that every balance subquery below is
                ' joined on.
                .AppendLine("#KOJKAM.業種コード,")
                .AppendLine("#KOJKAM.工事コード,")
                .AppendLine("#KOJKAM.工事名,")
                .AppendLine("#KOJKAM.略名称,")
                .AppendLine("#KOJKAM.工種コード,")
                .AppendLine("#KOJKAM.工種名,")
                .AppendLine("#KOJKAM.略名称2,")
                .AppendLine("#KOJKAM.契約区分,")
                .AppendLine("#KOJKAM.科目コード,")
                ' This is the outer LEFT JOIN to KF10 at the end of the statement, not the KF10
                ' inside the derived table. Its 科目コード is exposed as 外部科目コード, while the internal
                ' code stays in 科目コード.
                .AppendLine("KF10.科目コード AS 外部科目コード,")
                .AppendLine("KF10.科目名,")
                .AppendLine("KF10.貸借区分,")
                .AppendLine("KF10.工事入力区分,")
                .AppendLine("KF10.工事要素区分,")
                ' Month 00 comes from KF80 through KANKIS, and months 01–19 from #MOT through
                ' KANZAN. Every value is NULL when the join finds no row for the 工事, 工種 and
                ' account key.
                .AppendLine("KANKIS.金額00 AS 完金00, KANKIS.消費税00 AS 完税00,")
                .AppendLine("KANZAN.金額01 AS 完金01, KANZAN.消費税01 AS 完税01,")
                .AppendLine("KANZAN.金額02 AS 完金02, KANZAN.消費税02 AS 完税02,")
                .AppendLine("KANZAN.金額03 AS 完金03, KANZAN.消費税03 AS 完税03,")
                .AppendLine("KANZAN.金額04 AS 完金04, KANZAN.消費税04 AS 完税04,")
                .AppendLine("KANZAN.金額05 AS 完金05, KANZAN.消費税05 AS 完税05,")
                .AppendLine("KANZAN.金額06 AS 完金06, KANZAN.消費税06 AS 完税06,")
                .AppendLine("KANZAN.金額07 AS 完金07, KANZAN.消費税07 AS 完税07,")
                .AppendLine("KANZAN.金額08 AS 完金08, KANZAN.消費税08 AS 完税08,")
                .AppendLine("KANZAN.金額09 AS 完金09, KANZAN.消費税09 AS 完税09,")
                .AppendLine("KANZAN.金額10 AS 完金10, KANZAN.消費税10 AS 完税10,")
                .AppendLine("KANZAN.金額11 AS 完金11, KANZAN.消費税11 AS 完税11,")
                .AppendLine("KANZAN.金額12 AS 完金12, KANZAN.消費税12 AS 完税12,")
                .AppendLine("KANZAN.金額13 AS 完金13, KANZAN.消費税13 AS 完税13,")
                .AppendLine("KANZAN.金額14 AS 完金14, KANZAN.消費税14 AS 完税14,")
                .AppendLine("KANZAN.金額15 AS 完金15, KANZAN.消費税15 AS 完税15,")
                .AppendLine("KANZAN.金額16 AS 完金16, KANZAN.消費税16 AS 完税16,")
                .AppendLine("KANZAN.金額17 AS 完金17, KANZAN.消費税17 AS 完税17,")
                .AppendLine("KANZAN.金額18 AS 完金18, KANZAN.消費税18 AS 完税18,")
                .AppendLine("KANZAN.金額19 AS 完金19, KANZAN.消費税19 AS 完税19,")
                ' The uncompleted-work columns follow the same pattern from MISKIS for month 00
                ' and MISZAN for months 01–19.
                .AppendLine("MISKIS.金額00 AS 未金00, MISKIS.消費税00 AS 未税00,")
                .AppendLine("MISZAN.金額01 AS 未金01, MISZAN.消費税01 AS 未税01,")
                .AppendLine("MISZAN.金額02 AS 未金02, MISZAN.消費税02 AS 未税02,")
                .AppendLine("MISZAN.金額03 AS 未金03, MISZAN.消費税03 AS 未税03,")
                .AppendLine("MISZAN.金額04 AS 未金04, MISZAN.消費税04 AS 未税04,")
                .AppendLine("MISZAN.金額05 AS 未金05, MISZAN.消費税05 AS 未税05,")
                .AppendLine("MISZAN.金額06 AS 未金06, MISZAN.消費税06 AS 未税06,")
                .AppendLine("MISZAN.金額07 AS 未金07, MISZAN.消費税07 AS 未税07,")
                .AppendLine("MISZAN.金額08 AS 未金08, MISZAN.消費税08 AS 未税08,")
                .AppendLine("MISZAN.金額09 AS 未金09, MISZAN.消費税09 AS 未税09,")
                .AppendLine("MISZAN.金額10 AS 未金10, MISZAN.消費税10 AS 未税10,")
                .AppendLine("MISZAN.金額11 AS 未金11, MISZAN.消費税11 AS 未税11,")
                .AppendLine("MISZAN.金額12 AS 未金12, MISZAN.消費税12 AS 未税12,")
                .AppendLine("MISZAN.金額13 AS 未金13, MISZAN.消費税13 AS 未税13,")
                .AppendLine("MISZAN.金額14 AS 未金14, MISZAN.消費税14 AS 未税14,")
                .AppendLine("MISZAN.金額15 AS 未金15, MISZAN.消費税15 AS 未税15,")
                .AppendLine("MISZAN.金額16 AS 未金16, MISZAN.消費税16 AS 未税16,")
                .AppendLine("MISZAN.金額17 AS 未金17, MISZAN.消費税17 AS 未税17,")
                .AppendLine("MISZAN.金額18 AS 未金18, MISZAN.消費税18 AS 未税18,")
                .AppendLine("MISZAN.金額19 AS 未金19, MISZAN.消費税19 AS 未税19")
                ' Base rows: KF22 left-joined to KF23, then combined with KF10 by a comma join.
                ' This pairs every work entry with every qualifying account, so 10 entries and 5
                ' accounts give 50 rows.
                .AppendLine("FROM(")
                .AppendLine("SELECT")
                .AppendLine("KF22.業種コード,")
                .AppendLine("KF22.工事コード,")
                .AppendLine("KF22.工事名,")
                .AppendLine("KF22.略名称,")
                .AppendLine("KF22.契約区分,")
                ' The KF10 internal code becomes the 科目コード that every balance subquery is matched
                ' against.
                .AppendLine("KF10.内部科目コード AS 科目コード,")
                .AppendLine("KF23.工種コード,")
                .AppendLine("KF23.工種名, ")
                .AppendLine("KF23.略名称 AS 略名称2 ")
                .AppendLine("FROM")
                ' KF22 and KF23 are read from the common database by three-part names built from
                ' InitialDatabaseCom, so the Kei login must be able to read that database. The
                ' 品名コード test sits in the ON clause, so KF22 entries without a matching KF23 row
                ' remain with NULL 工種 columns. Those rows then match no balance join on 工種コード.
                ' 品名コード is unqualified, so it must exist in only one of the two tables.
                .AppendLine(String.Format("{0}.dbo.KF22 AS KF22 LEFT JOIN {1}.dbo.KF23 AS KF23 ON KF22.工事コード = KF23.工事コード AND 品名コード = ' ' , ", CKRBASELIBRARY.CKRConnectionInfo.InitialDatabaseCom, CKRBASELIBRARY.CKRConnectionInfo.InitialDatabaseCom))
                .AppendLine("KF10")
                .AppendLine("WHERE")
                ' Leaves out work entries registered after the processing month: for ShoriMonth 6,
                ' an entry with 登録月数 7 gets no rows.
                .AppendLine(String.Format("KF22.登録月数 <= {0} AND", ShoriMonth))
                ' Only accounts with 工事入力区分 3, 4 or 5 form base rows. Postings to other accounts
                ' remain in KF80 and #MOT but have no row to attach to.
                .AppendLine("KF10.工事入力区分 IN(3, 4, 5)")
                .AppendLine(") AS #KOJKAM")
                ''''完成
                .AppendLine("LEFT JOIN(")
                ' KANKIS: KF80 totals per 工事, 工種 and account, with no split by month.
                .AppendLine("SELECT")
                .AppendLine("KF80.工事コード,")
                .AppendLine("KF80.工種コード,")
                .AppendLine("KF80.内部科目コード AS 科目コード,")
                ' Sign rule: 工事要素区分 8 or 7 always give 貸方 minus 借方. Otherwise 貸借区分 1 gives 借方
                ' minus 貸方, and any other value, including NULL for an account missing from KF10,
                ' gives 貸方 minus 借方. With 借方 500 and 貸方 200, 貸借区分 1 yields 300 and 工事要素区分 7 yields
                ' -300.
                .AppendLine("SUM(CASE KF10.工事要素区分 WHEN 8 THEN KF80.貸方 - KF80.借方 ELSE CASE KF10.工事要素区分 WHEN 7 THEN KF80.貸方 - KF80.借方 ELSE  CASE KF10.貸借区分 WHEN 1 THEN KF80.借方 - KF80.貸方 ELSE KF80.貸方 - KF80.借方 END END END) AS 金額00,")
                ' Tax is summed as stored, without the sign rule applied to the amount.
                .AppendLine("SUM(KF80.消費税) AS 消費税00")
                .AppendLine("FROM")
                .AppendLine("KF80")
                ' The LEFT JOIN keeps KF80 rows whose account is missing from KF10; they take the
                ' last ELSE branch. A 内部科目コード with several KF10 rows adds its KF80 row once per
                ' match.
                .AppendLine("LEFT JOIN KF10 ON KF10.内部科目コード = KF80.内部科目コード")
                .AppendLine("GROUP BY")
                .AppendLine("KF80.工事コード,")
                .AppendLine("KF80.工種コード,")
                .AppendLine("KF80.内部科目コード")
                ' All three key parts must match, so a KF80 total shows only where the base query
                ' built the same 工事, 工種 and account row.
                .AppendLine(") AS KANKIS ON KANKIS.工事コード = #KOJKAM.工事コード AND KANKIS.科目コード = #KOJKAM.科目コード AND KANKIS.工種コード = #KOJKAM.工種コード")
                '''''完残月　'''''''
                .AppendLine("LEFT JOIN(")
                ' KANZAN: #MOT postings summed into one column per 月数 from 1 to 19 for each 工事, 工種
                ' and own account. Rows with 月数 0 match no WHEN, so they add to no column.
                .AppendLine("SELECT")
                .AppendLine("#MOT.工事コード,")
                .AppendLine("#MOT.工種コード,")
                .AppendLine("#MOT.科目コード,")
                ' Sign per #MOT row, with KF10 for the row's account and KF10A for the counter
                ' account. For 工事要素区分 8, postings against a class-9 counter account count 0;
                ' otherwise debits subtract and credits add. For 7, only postings against a
                ' class-9 counter account count, debits adding; all others give NULL, which SUM
                ' skips. Other classes follow 貸借区分: 1 adds debits and subtracts credits, other
                ' values reverse. A month-3 debit of 1000 to a 貸借区分 1 account adds 1000 to 金額03.
                .AppendLine("SUM(CASE #MOT.月数 WHEN  1 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END END) AS 金額01,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  2 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END END) AS 金額02,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  3 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END END) AS 金額03,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  4 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END END) AS 金額04,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  5 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END END) AS 金額05,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  6 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END END) AS 金額06,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  7 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END END) AS 金額07,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  8 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END END) AS 金額08,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  9 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END END) AS 金額09,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 10 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END END) AS 金額10,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 11 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END END) AS 金額11,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 12 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END END) AS 金額12,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 13 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END END) AS 金額13,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 14 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END END) AS 金額14,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 15 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END END) AS 金額15,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 16 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END END) AS 金額16,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 17 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END END) AS 金額17,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 18 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END END) AS 金額18,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 19 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END END) AS 金額19,")
                ' Tax columns apply the same sign rule to 外税消費税 plus 内税消費税. MakeMot's tax rows
                ' have both at 0, so only the net postings feed these sums.
                .AppendLine("SUM(CASE #MOT.月数 WHEN  1 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END END) AS 消費税01,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  2 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END END) AS 消費税02,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  3 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END END) AS 消費税03,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  4 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END END) AS 消費税04,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  5 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END END) AS 消費税05,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  6 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END END) AS 消費税06,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  7 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END END) AS 消費税07,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  8 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END END) AS 消費税08,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  9 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END END) AS 消費税09,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 10 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END END) AS 消費税10,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 11 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END END) AS 消費税11,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 12 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END END) AS 消費税12,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 13 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END END) AS 消費税13,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 14 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END END) AS 消費税14,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 15 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END END) AS 消費税15,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 16 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END END) AS 消費税16,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 17 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END END) AS 消費税17,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 18 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END END) AS 消費税18,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 19 THEN CASE KF10.工事要素区分 WHEN 8 THEN CASE KF10A.工事要素区分 WHEN 9 THEN 0 ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END WHEN 7 THEN CASE KF10A.工事要素区分 WHEN 9 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END END ELSE CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END END) AS 消費税19")
                .AppendLine("FROM")
                .AppendLine("#MOT")
                ' Supplies 工事要素区分 and 貸借区分 for the row's own account. A missing account leaves
                ' both NULL, which falls to the final ELSE branches.
                .AppendLine("LEFT JOIN KF10 ON KF10.内部科目コード = #MOT.科目コード")
                ' A second copy of KF10 for the counter account, used only for the 工事要素区分 9 tests.
                .AppendLine("LEFT JOIN KF10 AS KF10A ON KF10A.内部科目コード = #MOT.相手科目コード")
                ' Grouping by the own account means each #KF76 entry feeds two groups, its debit
                ' account and its credit account, each with its own sign.
                .AppendLine("GROUP BY")
                .AppendLine("#MOT.工事コード,")
                .AppendLine("#MOT.工種コード,")
                .AppendLine("#MOT.科目コード")
                .AppendLine(") AS KANZAN ON KANZAN.工事コード = #KOJKAM.工事コード AND KANZAN.科目コード = #KOJKAM.科目コード AND KANZAN.工種コード = #KOJKAM.工種コード")
                ''''完成（未成金額）
                .AppendLine("LEFT JOIN(")
                ' MISKIS: KF80 uncompleted-work totals per key, with no split by month.
                .AppendLine("SELECT")
                .AppendLine("KF80.工事コード,")
                .AppendLine("KF80.工種コード,")
                .AppendLine("KF80.内部科目コード AS 科目コード,")
                ' 工事要素区分 8 contributes 0. Otherwise 貸借区分 1 gives 借方未成 minus 貸方未成, and any other
                ' value, including a missing KF10 row, gives the reverse. 借方未成 400 and 貸方未成 100 on
                ' a 貸借区分 1 account give 300.
                .AppendLine("SUM(CASE KF10.工事要素区分 WHEN 8 THEN 0 ELSE CASE KF10.貸借区分 WHEN 1 THEN KF80.借方未成 - KF80.貸方未成 ELSE KF80.貸方未成 - KF80.借方未成 END END) AS 金額00,")
                ' Tax is summed unsigned, as in KANKIS.
                .AppendLine("SUM(KF80.消費税未成) AS 消費税00")
                .AppendLine("FROM")
                .AppendLine("KF80")
                .AppendLine("LEFT JOIN KF10 ON KF10.内部科目コード = KF80.内部科目コード")
                .AppendLine("GROUP BY")
                .AppendLine("KF80.工事コード,")
                .AppendLine("KF80.工種コード,")
                .AppendLine("KF80.内部科目コード")
                .AppendLine(") AS MISKIS ON MISKIS.工事コード = #KOJKAM.工事コード AND MISKIS.科目コード = #KOJKAM.科目コード AND MISKIS.工種コード = #KOJKAM.工種コード")
                '''''未成残月　'''''''
                .AppendLine("LEFT JOIN(")
                ' MISZAN, first part: #MOT grouped by 未成工事内訳 rather than by the own account, so
                ' amounts are credited to the breakdown code carried on the posting. MakeMot puts
                ' 0 there for tax rows, for KF71 credit sides and for KF72 debit sides.
                .AppendLine("SELECT")
                .AppendLine("#MOT.工事コード,")
                .AppendLine("#MOT.工種コード,")
                ' Renaming the breakdown code to 科目コード lets the outer join match it against the
                ' base row's account.
                .AppendLine("#MOT.未成工事内訳 AS 科目コード,")
                ' The sign follows only the breakdown account's 貸借区分: 1 adds debits and subtracts
                ' credits, and other values or missing KF10 rows reverse this. There is no 工事要素区分
                ' case here. A month-5 credit of 600 under a 貸借区分 1 code gives -600 in 金額05.
                .AppendLine("SUM(CASE #MOT.月数 WHEN  1 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END) AS 金額01,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  2 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END) AS 金額02,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  3 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END) AS 金額03,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  4 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END) AS 金額04,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  5 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END) AS 金額05,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  6 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END) AS 金額06,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  7 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END) AS 金額07,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  8 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END) AS 金額08,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  9 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END) AS 金額09,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 10 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END) AS 金額10,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 11 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END) AS 金額11,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 12 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END) AS 金額12,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 13 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END) AS 金額13,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 14 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END) AS 金額14,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 15 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END) AS 金額15,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 16 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END) AS 金額16,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 17 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END) AS 金額17,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 18 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END) AS 金額18,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 19 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.金額) ELSE -(#MOT.金額) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.金額) ELSE (#MOT.金額) END END END) AS 金額19,")
                ' Tax columns use 外税消費税 plus 内税消費税 under the same sign rule.
                .AppendLine("SUM(CASE #MOT.月数 WHEN  1 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END) AS 消費税01,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  2 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END) AS 消費税02,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  3 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END) AS 消費税03,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  4 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END) AS 消費税04,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  5 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END) AS 消費税05,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  6 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END) AS 消費税06,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  7 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END) AS 消費税07,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  8 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END) AS 消費税08,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  9 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END) AS 消費税09,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 10 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END) AS 消費税10,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 11 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END) AS 消費税11,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 12 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END) AS 消費税12,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 13 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END) AS 消費税13,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 14 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END) AS 消費税14,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 15 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END) AS 消費税15,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 16 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END) AS 消費税16,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 17 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END) AS 消費税17,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 18 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END) AS 消費税18,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 19 THEN CASE KF10.貸借区分 WHEN 1 THEN CASE #MOT.貸借発生 WHEN 1 THEN (#MOT.外税消費税 + #MOT.内税消費税) ELSE -(#MOT.外税消費税 + #MOT.内税消費税) END ELSE CASE #MOT.貸借発生 WHEN 1 THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END END) AS 消費税19")
                .AppendLine("FROM")
                .AppendLine("#MOT")
                ' KF10 is matched on 未成工事内訳, so the 貸借区分 deciding the sign belongs to the
                ' breakdown code, not to the posting account.
                .AppendLine("LEFT JOIN KF10 ON KF10.内部科目コード = #MOT.未成工事内訳")
                .AppendLine("GROUP BY")
                .AppendLine("#MOT.工事コード,")
                .AppendLine("#MOT.工種コード,")
                .AppendLine("#MOT.未成工事内訳")

                '仮払金の処理とその他日付補正
                .AppendLine("union all (")
                ' MISZAN, second part: #MOT rows whose own account has 工事要素区分 7, grouped by that
                ' account.
                .AppendLine("SELECT")
                .AppendLine("#MOT.工事コード,")
                .AppendLine("#MOT.工種コード,")
                .AppendLine("#MOT.科目コード AS 科目コード,")
                ' Every debit subtracts and every credit adds here, regardless of 貸借区分, so a
                ' month-2 debit of 500 gives -500. The 月01–月19 aliases are ignored because a UNION
                ' takes its names from the first branch. By position, the first nineteen sums land
                ' in 金額01–19 and the next nineteen in 消費税01–19.
                .AppendLine("SUM(CASE #MOT.月数 WHEN  1 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.金額) ELSE (#MOT.金額) END END) AS 月01,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  2 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.金額) ELSE (#MOT.金額) END END) AS 月02,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  3 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.金額) ELSE (#MOT.金額) END END) AS 月03,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  4 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.金額) ELSE (#MOT.金額) END END) AS 月04,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  5 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.金額) ELSE (#MOT.金額) END END) AS 月05,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  6 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.金額) ELSE (#MOT.金額) END END) AS 月06,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  7 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.金額) ELSE (#MOT.金額) END END) AS 月07,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  8 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.金額) ELSE (#MOT.金額) END END) AS 月08,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  9 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.金額) ELSE (#MOT.金額) END END) AS 月09,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 10 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.金額) ELSE (#MOT.金額) END END) AS 月10,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 11 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.金額) ELSE (#MOT.金額) END END) AS 月11,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 12 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.金額) ELSE (#MOT.金額) END END) AS 月12,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 13 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.金額) ELSE (#MOT.金額) END END) AS 月13,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 14 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.金額) ELSE (#MOT.金額) END END) AS 月14,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 15 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.金額) ELSE (#MOT.金額) END END) AS 月15,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 16 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.金額) ELSE (#MOT.金額) END END) AS 月16,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 17 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.金額) ELSE (#MOT.金額) END END) AS 月17,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 18 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.金額) ELSE (#MOT.金額) END END) AS 月18,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 19 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.金額) ELSE (#MOT.金額) END END) AS 月19,")
                ' Tax sums use 外税消費税 plus 内税消費税 with the same debit-negative rule.
                .AppendLine("SUM(CASE #MOT.月数 WHEN  1 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END) AS 月01,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  2 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END) AS 月02,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  3 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END) AS 月03,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  4 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END) AS 月04,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  5 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END) AS 月05,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  6 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END) AS 月06,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  7 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END) AS 月07,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  8 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END) AS 月08,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN  9 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END) AS 月09,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 10 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END) AS 月10,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 11 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END) AS 月11,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 12 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END) AS 月12,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 13 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END) AS 月13,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 14 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END) AS 月14,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 15 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END) AS 月15,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 16 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END) AS 月16,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 17 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END) AS 月17,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 18 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END) AS 月18,")
                .AppendLine("SUM(CASE #MOT.月数 WHEN 19 THEN CASE #MOT.貸借発生 WHEN 1THEN -(#MOT.外税消費税 + #MOT.内税消費税) ELSE (#MOT.外税消費税 + #MOT.内税消費税) END END) AS 月19")
                .AppendLine("FROM")
                .AppendLine("#MOT")
                ' The WHERE on a KF10 column makes this LEFT JOIN act as an inner match. Rows
                ' whose account is missing from KF10, or has any other 工事要素区分, are left out.
                .AppendLine("LEFT JOIN KF10 ON KF10.内部科目コード = #MOT.科目コード")
                .AppendLine("WHERE")
                .AppendLine("(KF10.工事要素区分 IN(7))")
                .AppendLine("GROUP BY")
                .AppendLine("#MOT.工事コード,")
                .AppendLine("#MOT.工種コード,")
                ' UNION ALL does not merge keys. A key found in both parts gives MISZAN two rows,
                ' and the outer LEFT JOIN then repeats that #KOJKAM row once for each.
                .AppendLine("#MOT.科目コード)")
                .AppendLine(") AS MISZAN ON MISZAN.工事コード = #KOJKAM.工事コード AND MISZAN.科目コード = #KOJKAM.科目コード AND MISZAN.工種コード = #KOJKAM.工種コード")
                ' No column is taken from this join. Every base row finds a match, since base rows
                ' come from KF22. It changes only the row count, when KF22 holds more than one row
                ' per 工事コード.
                .AppendLine(String.Format("LEFT JOIN {0}.dbo.KF22 ON {1}.dbo.KF22.工事コード = #KOJKAM.工事コード", CKRBASELIBRARY.CKRConnectionInfo.InitialDatabaseCom, CKRBASELIBRARY.CKRConnectionInfo.InitialDatabaseCom))
                ' Supplies 外部科目コード, 科目名, 貸借区分, 工事入力区分 and 工事要素区分 to the outer select by the base
                ' row's internal account code.
                .AppendLine("LEFT JOIN KF10 ON KF10.内部科目コード = #KOJKAM.科目コード")
                .AppendLine(") AS #KOJKAM")
            End With

            ' Needs #MOT from MakeMot on this session. It fails if #KOJKAM already exists.
            m_clsConKei.ExecuteNonQuery(sbSql.ToString)

        Catch ex As Exception
            ShowErrorMessage(ex)
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' DROP TABLE fails when the table is absent. Calling this before MergeKF76, or twice, shows
    ''' the error and returns False. #MOT holds its own copy of the data once created, so #KF76 may
    ''' be dropped right after MakeMot.
    ''' </summary>
    Public Function DropKF76() As Boolean
        Try
            m_clsConKei.ExecuteNonQuery("DROP TABLE #KF76")
        Catch ex As Exception
            ShowErrorMessage(ex)
            Return False
        End Try
        Return True

    End Function
    ''' <summary>
    ''' MakeKOJKAM reads #MOT, so this drop belongs after that step. A later MakeMot on the same
    ''' session needs it done first.
    ''' </summary>
    Public Function DropMOT() As Boolean
        Try
            m_clsConKei.ExecuteNonQuery("DROP TABLE #MOT")
        Catch ex As Exception
            ShowErrorMessage(ex)
            Return False
        End Try
        Return True

    End Function
    ''' <summary>
    ''' Frees the name so MakeKOJKAM can run again on the same session. Anything that reads #KOJKAM
    ''' must do so before this call.
    ''' </summary>
    Public Function DropKOJKAM() As Boolean
        Try
            m_clsConKei.ExecuteNonQuery("DROP TABLE #KOJKAM")
        Catch ex As Exception
            ShowErrorMessage(ex)
            Return False
        End Try
        Return True

    End Function


#Region " IDisposable Support "
    Private disposedValue As Boolean   ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Closes the connections that New() made; connections the caller handed in stay open.
        If Not Me.disposedValue Then
            ' The public Dispose passes True. With False, nothing is closed, but the object is
            ' still marked disposed.
            If disposing Then
                ' Only the Com field is tested. Both Own fields are set together in the
                ' parameterless constructor, so a non-Nothing Com means Kei is set as well.
                If m_clsOwnCom IsNot Nothing Then
                    m_clsOwnCom.Close()
                    ' The shared fields may still point at this pair, so other instances that use
                    ' them lose their connections too.
                    m_clsOwnKei.Close()
                End If
            End If

            ' Set even when disposing is False, so any later call does nothing.
            Me.disposedValue = True
        End If
    End Sub

#Region " IDisposable Support "
    ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
        Dispose(True)
        ' This class declares no finalizer. The call matters only for a derived type that adds
        ' one.
        GC.SuppressFinalize(Me)
    End Sub

#End Region
#End Region
End Class
