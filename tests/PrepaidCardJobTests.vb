''' <summary>
''' The jobs of ../shared/JOBS.md against the README's MariaDB database, called as the till calls
''' them. The tables are loaded afresh from PrepaidCard.sql once; each test uses its own product
''' level, so the tests do not see each other's cards.
''' </summary>
Public Class PrepaidCardJobTests
    Implements IDisposable

    Private Const NotFoundText As String = "ไม่พบบัตรหมายเลขนี้"
    Private Const NotToppedUpText As String = "บัตรยังไม่มีการเติมเงินเลย ทำให้ไม่สามารถทำการคืนเงินได้ กรุณาตรวจสอบบัตรอีกครั้ง"
    ''' <summary>
    ''' xUnit builds a fresh instance for each test, so each test opens its own connection and
    ''' Dispose closes it.
    ''' </summary>
    Private ReadOnly clsVariable As New ClassGlobalVariable
    ''' <summary>
    ''' Receives the message from the last process call. Asserts pass it on, so a failed test shows
    ''' why the call refused.
    ''' </summary>
    Private resultText As String

    ''' <summary>
    ''' A shared constructor runs once, before the first instance. Dropping the five tables before
    ''' the script runs makes card IDs start afresh. Because IDs are numbered per product level, a
    ''' test on its own level sees its first card as ID 1.
    ''' </summary>
    Shared Sub New()
        Using conn As MySqlConnection = OpenConnection()
            Call New MySqlScript(conn, "Drop Table If Exists PrepaidCardInfo, PrepaidCardHistoryFront, PrepaidCardHistory, " & _
                                       "PrepaidCard_AmountDetailFront, PrepaidCard_AmountDetail; " & _
                                       File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "PrepaidCard.sql"))).Execute()
        End Using
    End Sub

    Public Sub New()
        clsVariable.POSDBUtil = New CDBUtil
        clsVariable.POSConn = OpenConnection()
        ' These globals are read by the process calls. Session 7 and computer 3 are what Job4
        ' finds in the history rows.
        clsUtilData.POSCurrentDate = Date.Today
        clsUtilData.POSCurrentSessionID = 7
        clsUtilData.POSComputerID = 3
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        clsVariable.POSConn.Close()
    End Sub

    ''' <summary>
    ''' The caller owns the returned open connection and must close it.
    ''' </summary>
    Private Shared Function OpenConnection() As MySqlConnection
        Dim conn As New MySqlConnection(If(Environment.GetEnvironmentVariable("POS_PREPAID_DB"), _
                                           "Server=localhost;Database=posprepaid;User ID=posprepaid;Password=posprepaid"))
        conn.Open()
        Return conn
    End Function

    'Register cards as the till does, inside its own transaction
    Private Sub Register(ByVal shopID As Integer, ByVal ParamArray cardNo() As String)
        ' Cards get the next free CardIDs of the level in the order given; see Job6.
        Dim transaction As MySqlTransaction = clsVariable.POSConn.BeginTransaction()
        PrepaidCardSQL.AddNewPrepaidCardInfo(clsVariable.POSDBUtil, clsVariable.POSConn, transaction, cardNo, shopID, 1, FormatDateTimeForMySQL(Date.Now))
        transaction.Commit()
    End Sub

    Private Function Find(ByVal cardNo As String) As Data_PrepaidCardInfo
        Dim cardInfo As Data_PrepaidCardInfo = Nothing
        ' Asserting here makes a failed lookup report the message the search returned.
        Assert.True(SearchCardInfoFromCardNoProcess(clsVariable, cardNo, cardInfo, resultText), resultText)
        Return cardInfo
    End Function

    Private Function Change(ByVal cardInfo As Data_PrepaidCardInfo, ByVal amount As Decimal, ByVal prepaidType As ePrepaidHistoryType) As Boolean
        ' Passes computer 3, the card's own product level as shopID, and staff 9. The call updates
        ' cardInfo in place, so State(cardInfo) shows the new UDID, status and balance without
        ' reloading.
        Return RefillOrReturnAmountInPrepaidCardProcess(clsVariable, amount, prepaidType, 3, cardInfo.iCardProductLevelID, 9, cardInfo, resultText)
    End Function

    'UDID, status and balance of a card, for comparing in one assertion
    Private Shared Function State(ByVal cardInfo As Data_PrepaidCardInfo) As Tuple(Of String, Integer, Decimal)
        Return Tuple.Create(cardInfo.szCardUDID, cardInfo.iCardStatus, cardInfo.fCurrentAmount)
    End Function

    Private Sub SetStatus(ByVal cardID As Integer, ByVal shopID As Integer, ByVal cardStatus As Integer)
        Dim transaction As MySqlTransaction = clsVariable.POSConn.BeginTransaction()
        ' Writes any integer status, which lets tests put a card in states 3 or 4 that the enum
        ' does not name.
        PrepaidCardSQL.UpdatePrepaidCardStatus(clsVariable.POSDBUtil, clsVariable.POSConn, transaction, cardID, shopID, cardStatus, FormatDateTimeForMySQL(Date.Now), 1)
        transaction.Commit()
    End Sub

    'Every value of every row, row after row, as Decimal
    Private Function Decimals(ByVal sql As String) As Decimal()
        ' Flattens row by row: two rows of four columns give eight values in row order. Every
        ' selected value must convert to Decimal.
        Return Rows(sql).Rows.Cast(Of DataRow).SelectMany(Function(r) r.ItemArray.Select(Function(v) CDec(v))).ToArray()
    End Function

    Private Function Rows(ByVal sql As String) As DataTable
        Return clsVariable.POSDBUtil.List(sql, clsVariable.POSConn)
    End Function

    Private Function Count(ByVal table As String, ByVal cardUDID As String) As Integer
        ' Counts the group's rows by splicing the UDID into the SQL text. UDIDs are GUID strings.
        Return Rows("Select * From " & table & " Where CardUDID = '" & cardUDID & "'").Rows.Count
    End Function

    Private Function Summary(ByVal cardUDID As String, ByVal isFrontTable As Boolean) As Dictionary(Of Integer, Decimal)
        Dim totals As New Dictionary(Of Integer, Decimal)
        For Each row As DataRow In PrepaidCardSQL.GetSummaryHistoryByPrepaidType(clsVariable.POSDBUtil, clsVariable.POSConn, cardUDID, isFrontTable).Rows
            ' Keyed by PrepaidType, so a later row for the same type overwrites an earlier one.
            totals(CInt(row("PrepaidType"))) = CDec(row("TotalAmount"))
        Next
        Return totals
    End Function

    '==== One test a job ====

    <Fact>
    Public Sub Job1_FindsCardByNumber()
        Register(1, "J1-A")
        Dim cardInfo As Data_PrepaidCardInfo = Find("J1-A")
        ' A new card is ID 1 on level 1, with an empty UDID, status Empty, balance 0 and expire
        ' date Date.MinValue.
        Assert.Equal(Tuple.Create(1, 1, "J1-A", "", CInt(ePrepaidCardStatus.Empty), 0D, Date.MinValue), _
                     Tuple.Create(cardInfo.iCardID, cardInfo.iCardProductLevelID, cardInfo.szCardNo, cardInfo.szCardUDID, cardInfo.iCardStatus, cardInfo.fCurrentAmount, cardInfo.dExpireDate))
    End Sub

    <Fact>
    Public Sub Job2_FindsCardByIDAndLevel()
        Register(2, "J2-A", "J2-B")
        Dim cardInfo As Data_PrepaidCardInfo = Nothing
        ' IDs follow the array order, so ID 2 on level 2 is the second number registered.
        Assert.True(SearchCardInfoFromCardIDProcess(clsVariable, 2, 2, cardInfo, resultText), resultText)
        Assert.Equal("J2-B", cardInfo.szCardNo)
    End Sub

    <Fact>
    Public Sub Job3_ChecksWhatAnEmptyCardAllows()
        Register(3, "J3-A")
        Dim cardInfo As Data_PrepaidCardInfo = Find("J3-A")
        Assert.True(CheckValidForRefillOrReturnAmount(clsVariable, ePrepaidHistoryType.CardTopup, cardInfo, resultText))
        ' An Empty card may be topped up, but a write-off is refused with the same message as a
        ' refund.
        Assert.False(CheckValidForRefillOrReturnAmount(clsVariable, ePrepaidHistoryType.CardWriteOff, cardInfo, resultText))
        Assert.Equal(NotToppedUpText, resultText)
    End Sub

    <Fact>
    Public Sub Job4_TopUpStartsAGroupAndRaisesTheBalance()
        Register(4, "J4-A")
        Dim cardInfo As Data_PrepaidCardInfo = Find("J4-A")
        Assert.True(Change(cardInfo, 500, ePrepaidHistoryType.CardTopup), resultText)
        ' The first top-up gives the card its UDID. The second top-up keeps it.
        Dim udid As String = cardInfo.szCardUDID
        Assert.True(Change(cardInfo, 100, ePrepaidHistoryType.CardTopup), resultText)

        Assert.Equal(Tuple.Create(udid, CInt(ePrepaidCardStatus.InUsed), 600D), State(cardInfo))
        Dim stored As Data_PrepaidCardInfo = Find("J4-A")
        Assert.Equal(Tuple.Create(udid, CInt(ePrepaidCardStatus.InUsed), 600D), State(stored))
        ' 36 characters is the length of Guid.ToString() with hyphens.
        Assert.Equal(36, udid.Length)
        ' One amount-detail row for the whole group, despite two top-ups.
        Assert.Equal(1, Count("PrepaidCard_AmountDetailFront", udid))
        ' Ordered by PreviousAmount: 500 from 0, then 100 from 500, each with session 7 and
        ' computer 3.
        Assert.Equal({500D, 0D, 7D, 3D, 100D, 500D, 7D, 3D}, _
                     Decimals("Select Amount, PreviousAmount, SessionID, SessionComputerID From PrepaidCardHistoryFront Where CardUDID = '" & udid & "' Order By PreviousAmount"))
    End Sub

    <Fact>
    Public Sub Job5_RefundToZeroSettlesTheGroup()
        Register(5, "J5-A")
        Dim cardInfo As Data_PrepaidCardInfo = Find("J5-A")
        Assert.True(Change(cardInfo, 500, ePrepaidHistoryType.CardTopup), resultText)
        Dim udid As String = cardInfo.szCardUDID
        Assert.True(Change(cardInfo, 200, ePrepaidHistoryType.CardWriteOff), resultText)
        ' Each Find reloads from the table. A write-off of 200 from 500 leaves 300 and InUsed.
        Assert.Equal(Tuple.Create(CInt(ePrepaidCardStatus.InUsed), 300D), Tuple.Create(Find("J5-A").iCardStatus, Find("J5-A").fCurrentAmount))

        ' Returning the remaining 300 brings the balance to 0. That empties the card, clears its
        ' UDID and moves the group out of the Front tables.
        Assert.True(Change(cardInfo, 300, ePrepaidHistoryType.CardReturnAmount), resultText)
        Assert.Equal(Tuple.Create("", CInt(ePrepaidCardStatus.Empty), 0D), State(cardInfo))
        Dim stored As Data_PrepaidCardInfo = Find("J5-A")
        Assert.Equal(Tuple.Create("", CInt(ePrepaidCardStatus.Empty), 0D), State(stored))
        ' The live tables drop to zero rows. The settled history holds the three changes, and the
        ' settled detail holds one row.
        Assert.Equal({0, 0, 3, 1}, {Count("PrepaidCardHistoryFront", udid), Count("PrepaidCard_AmountDetailFront", udid), _
                                    Count("PrepaidCardHistory", udid), Count("PrepaidCard_AmountDetail", udid)})
        Dim detail As DataRow = Rows("Select Amount, ReturnDate From PrepaidCard_AmountDetail Where CardUDID = '" & udid & "'").Rows(0)
        ' The settled detail keeps the 500 topped up and today's date as its return date.
        Assert.Equal(Tuple.Create(500D, Date.Today), Tuple.Create(CDec(detail("Amount")), CDate(detail("ReturnDate"))))
    End Sub

    <Fact>
    Public Sub Job6_RegistersCardsContinuingTheLevelsIDs()
        Register(6, "J6-A", "J6-B")
        Register(6, "J6-C")
        ' Read three columns at a time, ordered by number: IDs 1, 2 and 3 continue across both
        ' calls, each card at status 1 and balance 0.
        Assert.Equal({1D, 1D, 0D, 2D, 1D, 0D, 3D, 1D, 0D}, _
                     Decimals("Select CardID, CardStatus, CurrentAmount From PrepaidCardInfo Where ProductLevelID = 6 Order By CardNo"))
    End Sub

    <Fact>
    Public Sub Job7_FindsWhichCardNumbersExist()
        Register(7, "J7-A", "J7-B")
        ' Only the numbers on file for level 7 come back. J7-X is absent.
        Dim found As DataTable = PrepaidCardSQL.CheckExistForListOfCardNo(clsVariable.POSDBUtil, clsVariable.POSConn, {"J7-B", "J7-X"}, 7)
        Assert.Equal({"J7-B"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("CardNo"))).ToArray())
    End Sub

    <Fact>
    Public Sub Job8_LoadsARowForEveryNumberGiven()
        Register(8, "J8-A")
        Dim cards As DataTable = PrepaidCardSQL.GetPrepaidCardInfoFromListOfCardNo(clsVariable.POSDBUtil, clsVariable.POSConn, {"J8-A", "J8-X"}, 8)
        ' One row per number given, even an unknown one, whose CardID is DBNull. The unknown
        ' number comes first in the result.
        Assert.Equal({"J8-X", "J8-A"}, cards.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("CardNoFromList"))).ToArray())
        Assert.True(IsDBNull(cards.Rows(0)("CardID")))
        Assert.Equal(1, CInt(cards.Rows(1)("CardID")))
    End Sub

    <Fact>
    Public Sub Job9_StatusSetOutsideEmptyAndInUsedIsRefused()
        Register(9, "J9-A")
        ' Card 1 on level 9 gets status 3, which is neither Empty nor InUsed.
        SetStatus(1, 9, 3)
        Dim cardInfo As Data_PrepaidCardInfo = Find("J9-A")
        Assert.Equal(3, cardInfo.iCardStatus)
        ' A refund of a card in an unknown status gets its own message, not the not-topped-up one.
        Assert.False(CheckValidForRefillOrReturnAmount(clsVariable, ePrepaidHistoryType.CardReturnAmount, cardInfo, resultText))
        Assert.Equal("บัตรไม่อยู่ในสถานะที่สามารถทำการคืนเงินได้ กรุณาตรวจสอบบัตรอีกครั้ง", resultText)
    End Sub

    <Fact>
    Public Sub Job10_SummarisesLiveAndSettledHistory()
        Register(10, "J10-A")
        Dim cardInfo As Data_PrepaidCardInfo = Find("J10-A")
        Assert.True(Change(cardInfo, 500, ePrepaidHistoryType.CardTopup), resultText)
        Dim udid As String = cardInfo.szCardUDID
        Assert.True(Change(cardInfo, 200, ePrepaidHistoryType.CardReturnAmount), resultText)
        ' While the group is live, the Front summary shows the top-up as +500 and the refund as
        ' -200.
        Assert.Equal(New Dictionary(Of Integer, Decimal) From {{1, 500D}, {2, -200D}}, Summary(udid, True))

        Assert.True(Change(cardInfo, 300, ePrepaidHistoryType.CardReturnAmount), resultText)
        ' Once the balance reaches zero, the Front tables are empty and the totals are read from
        ' the settled tables.
        Assert.Empty(Summary(udid, True))
        Assert.Equal(New Dictionary(Of Integer, Decimal) From {{1, 500D}, {2, -500D}}, Summary(udid, False))
    End Sub

    '==== Error paths ====

    <Fact>
    Public Sub UnknownAndDeletedCardNumbersAreNotFound()
        Register(11, "E1-DEL")
        ' The Deleted flag is set directly. Such a card is then reported like an unknown number.
        clsVariable.POSDBUtil.sqlExecute("Update PrepaidCardInfo Set Deleted = 1 Where CardNo = 'E1-DEL'", clsVariable.POSConn)
        For Each cardNo As String In {"E1-UNKNOWN", "E1-DEL"}
            Dim cardInfo As Data_PrepaidCardInfo = Nothing
            Assert.False(SearchCardInfoFromCardNoProcess(clsVariable, cardNo, cardInfo, resultText))
            ' Even on failure cardInfo comes back filled, with ID and level -1.
            Assert.Equal(Tuple.Create(-1, -1, NotFoundText), Tuple.Create(cardInfo.iCardID, cardInfo.iCardProductLevelID, resultText))
        Next
    End Sub

    <Fact>
    Public Sub RefusedChangesWriteNothing()
        Register(12, "E2-EMPTY", "E2-OTHER")
        Dim emptyCard As Data_PrepaidCardInfo = Find("E2-EMPTY")
        ' Refunding an Empty card is refused before anything is written.
        Assert.False(Change(emptyCard, 100, ePrepaidHistoryType.CardReturnAmount))
        Assert.Equal(NotToppedUpText, resultText)

        ' Card 2 on level 12 is E2-OTHER. Status 4 refuses a top-up.
        SetStatus(2, 12, 4)
        Dim otherCard As Data_PrepaidCardInfo = Find("E2-OTHER")
        Assert.False(Change(otherCard, 100, ePrepaidHistoryType.CardTopup))
        Assert.Equal("บัตรไม่อยู่ในสถานะที่สามารถทำการเติมเงินได้ กรุณาตรวจสอบบัตรอีกครั้ง", resultText)

        Assert.Equal(0, Rows("Select * From PrepaidCardHistoryFront Where ProductLevelID = 12").Rows.Count)
        Assert.Equal(0, Rows("Select * From PrepaidCard_AmountDetailFront Where ProductLevelID = 12").Rows.Count)
        ' The refused calls left no history or detail rows, and both cards keep their status and a
        ' balance of 0.00.
        Assert.Equal({"1:0.00", "4:0.00"}, Rows("Select CardStatus, CurrentAmount From PrepaidCardInfo Where ProductLevelID = 12 Order By CardID").Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1)).ToArray())
    End Sub

    <Fact>
    Public Sub CardNumberWithQuoteIsRegisteredAndFound()
        ' The quote and backslash must survive both the insert and the lookup unchanged.
        Register(13, "E3-O'Neil\1")
        Assert.Equal("E3-O'Neil\1", Find("E3-O'Neil\1").szCardNo)
    End Sub

End Class
