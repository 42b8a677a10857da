''' <summary>
''' Does the till's part: registers the card numbers given on the command line, tops up the first
''' by 500, refunds 200 of it and prints every given card.
''' </summary>
Module Program

    ''' <summary>
    ''' Steps must run in this order: open the connection, load the tables from PrepaidCard.sql,
    ''' register the new numbers, change the first card, then print. The one connection stays open
    ''' until the last line.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Const shopID As Integer = 1
        Const staffID As Integer = 1
        Dim resultText As String = ""
        Dim cardInfo As Data_PrepaidCardInfo = Nothing

        Dim clsVariable As New ClassGlobalVariable
        clsVariable.POSDBUtil = New CDBUtil
        ' If() falls back to the local connection string only when POS_PREPAID_DB is unset, that
        ' is, when it returns Nothing.
        clsVariable.POSConn = New MySqlConnection(If(Environment.GetEnvironmentVariable("POS_PREPAID_DB"), _
                                                     "Server=localhost;Database=posprepaid;User ID=posprepaid;Password=posprepaid"))
        clsVariable.POSConn.Open()
        clsUtilData.POSCurrentDate = Date.Today
        ' The history rows that the top-up and refund write take their session ID from here; the
        ' tests set 7 and find 7 in PrepaidCardHistoryFront.
        clsUtilData.POSCurrentSessionID = 1
        clsUtilData.POSComputerID = 1

        Call New MySqlScript(clsVariable.POSConn, File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "PrepaidCard.sql"))).Execute()

        'Register the card numbers that are not there yet
        Dim newCardNo As New List(Of String)(args)
        ' Numbers already on file for this shopID are dropped, so only new ones are inserted. The
        ' value passed as shopID is stored as the card's ProductLevelID.
        For Each row As DataRow In PrepaidCardSQL.CheckExistForListOfCardNo(clsVariable.POSDBUtil, clsVariable.POSConn, args, shopID).Rows
            newCardNo.Remove(CStr(row("CardNo")))
        Next
        ' The insert runs in its own transaction and is committed before the card is changed.
        Dim transaction As MySqlTransaction = clsVariable.POSConn.BeginTransaction()
        PrepaidCardSQL.AddNewPrepaidCardInfo(clsVariable.POSDBUtil, clsVariable.POSConn, transaction, newCardNo.ToArray(), shopID, staffID, _
                                             FormatDateTimeForMySQL(Date.Now))
        transaction.Commit()

        'Top up the first card by 500, then refund 200 of it
        If args.Length > 0 AndAlso _
           (SearchCardInfoFromCardNoProcess(clsVariable, args(0), cardInfo, resultText) = False OrElse _
            RefillOrReturnAmountInPrepaidCardProcess(clsVariable, 500, ePrepaidHistoryType.CardTopup, clsUtilData.POSComputerID, shopID, staffID, cardInfo, resultText) = False OrElse _
            RefillOrReturnAmountInPrepaidCardProcess(clsVariable, 200, ePrepaidHistoryType.CardReturnAmount, clsUtilData.POSComputerID, shopID, staffID, cardInfo, resultText) = False) Then
            ' OrElse stops at the first step that returns False, so resultText holds only that
            ' step's message. From an empty card, +500 then -200 leaves 300 and InUsed. With no
            ' arguments nothing is changed or printed here.
            Console.WriteLine(resultText)
        End If

        ' Every argument was registered above, so each number has a card row to print.
        For Each row As DataRow In PrepaidCardSQL.GetPrepaidCardInfoFromListOfCardNo(clsVariable.POSDBUtil, clsVariable.POSConn, args, shopID).Rows
            Console.WriteLine("{0}  {1}  {2}", row("CardNoFromList"), CType(row("CardStatus"), ePrepaidCardStatus), row("CurrentAmount"))
        Next
        clsVariable.POSConn.Close()
    End Sub

End Module
