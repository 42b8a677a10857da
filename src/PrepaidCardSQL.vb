Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSDBSQLFront.POSGenerateDBSQL
Imports System.Text
Friend Class PrepaidCardSQL
    Public Shared Function GetPrepaidCardInfo(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal cardNo As String) As DataTable
        Dim mySql As String
        ' Looks up by card number and skips rows flagged Deleted, so a number with no live row
        ' gives an empty table.
        mySql = "Select * From PrepaidCardInfo Where CardNo = '" & ReplaceSuitableStringForSQL(cardNo) & "' AND Deleted = 0 "
        Return dbUtil.List(mySql, objCnn)
    End Function

    ''' <summary>
    ''' Static helpers that build MySQL text for prepaid cards and run it through the supplied
    ''' CDBUtil. Callers pass the open connection and, for writes, the transaction, and each writer
    ''' returns the count from sqlExecute. Cards are keyed by the pair CardID and ProductLevelID,
    ''' and history and amount-detail rows are tied to a card's CardUDID.
    ''' </summary>
    Public Shared Function GetPrepaidCardInfo(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal cardID As Integer, ByVal cardProductLevelID As Integer) As DataTable
        Dim mySql As String
        ' Unlike the card-number lookup, this key lookup does not filter on Deleted, so a deleted
        ' card is still returned.
        mySql = "Select * From PrepaidCardInfo Where CardID = " & cardID & " AND ProductLevelID = " & cardProductLevelID
        Return dbUtil.List(mySql, objCnn)
    End Function

    Public Shared Function GetPrepaidCardInfoFromListOfCardNo(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal cardNo() As String, ByVal shopID As Integer) As DataTable
        ' The card numbers go into a real table named after shopID, so different shops use
        ' different table names; the table is dropped again once the join has run.
        CreateTempTableForListOfCardNo(dbUtil, objCnn, cardNo, "GetCardInfo" & shopID)

        Dim rsData As DataTable
        Dim mySql As String
        ' The outer join keeps one row for each listed number even when no card matches, and then
        ' every cf column is null and only CardNoFromList holds the number. The join does not
        ' filter on Deleted, and a number listed twice yields two rows. Under MySQL ordering, null
        ' CardNo values sort first, so unmatched numbers lead the result.
        mySql = "Select c.CardNo as CardNoFromList, cf.* From GetCardInfo" & shopID & " c LEFT OUTER JOIN PrepaidCardInfo cf ON " & _
                " cf.CardNo = c.CardNo Order By cf.CardNo "
        rsData = dbUtil.List(mySql, objCnn)

        mySql = "Drop Table If Exists GetCardInfo" & shopID
        dbUtil.sqlExecute(mySql, objCnn)

        Return rsData
    End Function

    Public Shared Function InsertPrepaidCardHistoryFront(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal cardID As Integer, ByVal cardProductLevelID As Integer, ByVal cardUDID As String, ByVal amount As Decimal, ByVal previousAmount As Decimal, _
                                                         ByVal prepaidType As Integer, ByVal transID As Integer, ByVal transComID As Integer, ByVal sessionID As Integer, ByVal sessionComID As Integer, ByVal comment As String, _
                                                         ByVal staffID As Integer, ByVal historyDateTime As String, ByVal insertShopID As Integer, ByVal insertComID As Integer) As Integer

        Dim mySql As String
        ' The date argument is inserted without quotes, so historyDateTime must already be a
        ' complete SQL date literal or expression. transComID fills ComputerID and insertShopID
        ' fills InsertProductLevelID.
        mySql = "Insert INTO PrepaidCardHistoryFront(CardID, ProductLevelID, CardUDID, Amount, PreviousAmount, PrepaidType, TransactionID, ComputerID, " & _
                "SessionID, SessionComputerID, PrepaidComment, StaffID, HistoryDateTime, InsertProductLevelID, InsertComputerID) VALUES(" & _
                 cardID & ", " & cardProductLevelID & ", '" & ReplaceSuitableStringForSQL(cardUDID) & "', " & amount & ", " & previousAmount & ", " & _
                 prepaidType & ", " & transID & ", " & transComID & ", " & _
                 sessionID & ", " & sessionComID & ", '" & ReplaceSuitableStringForSQL(comment) & "', " & staffID & ", " & _
                 historyDateTime & ", " & insertShopID & ", " & insertComID & "); "

        Return dbUtil.sqlExecute(mySql, objCnn, objTrans)
    End Function

    Public Shared Function SetCurrentUDIDAndCardStatusInPrepaidCardInfo(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal cardID As Integer, ByVal cardProductLevelID As Integer, ByVal cardUDID As String, ByVal cardStatus As Integer, _
                                                                        ByVal updateDate As String, ByVal updateStaffID As Integer) As Integer

        Dim mySql As String
        ' Only the row matching both CardID and ProductLevelID changes; updateDate, like every
        ' date argument in this class, is spliced unquoted and must arrive as ready SQL text.
        mySql = "Update PrepaidCardInfo Set CurrentUDID = '" & ReplaceSuitableStringForSQL(cardUDID) & "', CardStatus = " & cardStatus & ", UpdateDate = " & updateDate & ", UpdateStaffID = " & updateStaffID & _
                " Where CardID = " & cardID & " AND ProductLevelID = " & cardProductLevelID

        Return dbUtil.sqlExecute(mySql, objCnn, objTrans)
    End Function

    Public Shared Function UpdatePrepaidCardInfo(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal cardID As Integer, ByVal cardProductLevelID As Integer, ByVal currentAmount As Decimal, ByVal depositAmount As Decimal, ByVal memberID As Integer, _
                                                 ByVal expireDate As String, ByVal updateDate As String, ByVal updateStaffID As Integer) As Integer
        Dim mySql As String
        ' Overwrites the balance, deposit, member and expiry of one card in a single statement,
        ' leaving CardStatus and CurrentUDID as they are.
        mySql = "Update PrepaidCardInfo Set CurrentAmount = " & currentAmount & ", DepositAmount = " & depositAmount & ", MemberID = " & memberID & ", ExpireDate = " & expireDate & ", UpdateDate = " & updateDate & ", UpdateStaffID = " & updateStaffID & _
                " Where CardID = " & cardID & " AND ProductLevelID = " & cardProductLevelID

        Return dbUtil.sqlExecute(mySql, objCnn, objTrans)
    End Function

    Public Shared Function UpdatePrepaidCardStatus(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal cardID As Integer, ByVal cardProductLevelID As Integer, ByVal cardStatus As Integer, _
                                                ByVal updateDate As String, ByVal updateStaffID As Integer) As Integer
        Dim mySql As String
        ' Changes only the status and audit fields, leaving amounts and the current UDID
        ' untouched.
        mySql = "Update PrepaidCardInfo Set CardStatus = " & cardStatus & ", UpdateDate = " & updateDate & ", UpdateStaffID = " & updateStaffID & _
                " Where CardID = " & cardID & " AND ProductLevelID = " & cardProductLevelID

        Return dbUtil.sqlExecute(mySql, objCnn, objTrans)
    End Function

    Public Shared Function AddNewPrepaidCardAmountDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal cardUDID As String, ByVal cardID As Integer, ByVal cardProductLevelID As Integer, _
                                                         ByVal saleDate As String, ByVal updateDate As String) As Integer
        Dim mySql As String
        ' updateDate fills both InsertDate and UpdateDate, so a fresh detail row starts with equal
        ' timestamps. Amount fields are not set here; FinalizePrepaidCardAmountDetail writes them
        ' later for the same CardUDID.
        mySql = "INSERT INTO PrepaidCard_AmountDetailFront(CardUDID, CardID, ProductLevelID, SaleDate, InsertDate, UpdateDate) VALUES('" & ReplaceSuitableStringForSQL(cardUDID) & _
                "', " & cardID & ", " & cardProductLevelID & ", " & saleDate & ", " & updateDate & ", " & updateDate & "); "

        Return dbUtil.sqlExecute(mySql, objCnn, objTrans)
    End Function


    Public Shared Function FinalizePrepaidCardAmountDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal cardUDID As String, ByVal amount As Decimal, ByVal usedAmount As Decimal, ByVal depositAmount As Decimal, _
                                                         ByVal comment As String, ByVal returnDate As String, ByVal updateDate As String) As Integer
        Dim mySql As String
        ' Matches on CardUDID alone, so every front detail row carrying that UDID receives the
        ' same amounts, comment and return date.
        mySql = "Update PrepaidCard_AmountDetailFront Set Amount = " & amount & ", UsedAmount = " & usedAmount & ", DepositAmount = " & depositAmount & _
                ", PrepaidComment = '" & ReplaceSuitableStringForSQL(comment) & "', ReturnDate = " & returnDate & ", UpdateDate = " & updateDate & _
                " Where CardUDID = '" & ReplaceSuitableStringForSQL(cardUDID) & "' "

        Return dbUtil.sqlExecute(mySql, objCnn, objTrans)
    End Function

    Public Shared Function TransferPrepaidHistoryFrontToToRealTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal cardUDID As String) As Boolean
        Dim mySql, tempColumnSQL As String

        Dim isUseMemberIDColumn As Boolean
        Dim emptyList() As String = New String() {}
        ' The column list comes from the destination table and is reused in the SELECT, so
        ' PrepaidCardHistoryFront must have a column of the same name for each one.
        tempColumnSQL = GenerateAllColumnSQL(dbUtil, objCnn, objTrans, "PrepaidCardHistory", emptyList, False)

        mySql = "INSERT INTO PrepaidCardHistory(" & tempColumnSQL & ") SELECT " & _
                tempColumnSQL & " FROM PrepaidCardHistoryFront Where CardUDID = '" & ReplaceSuitableStringForSQL(cardUDID) & "' "
        dbUtil.sqlExecute(mySql, objCnn, objTrans)

        ' Same copy for the amount-detail pair, with its own column list built from
        ' PrepaidCard_AmountDetail.
        tempColumnSQL = GenerateAllColumnSQL(dbUtil, objCnn, objTrans, "PrepaidCard_AmountDetail", emptyList, False)

        mySql = "INSERT INTO PrepaidCard_AmountDetail(" & tempColumnSQL & ") SELECT " & _
                tempColumnSQL & " FROM PrepaidCard_AmountDetailFront Where CardUDID = '" & ReplaceSuitableStringForSQL(cardUDID) & "' "
        dbUtil.sqlExecute(mySql, objCnn, objTrans)

        ' The deletes run only after both copies, all with objTrans, so a rollback of the caller's
        ' transaction undoes the copies and the deletes together.
        mySql = "Delete From PrepaidCardHistoryFront Where CardUDID = '" & ReplaceSuitableStringForSQL(cardUDID) & "' "
        dbUtil.sqlExecute(mySql, objCnn, objTrans)

        mySql = "Delete From PrepaidCard_AmountDetailFront Where CardUDID = '" & ReplaceSuitableStringForSQL(cardUDID) & "' "
        dbUtil.sqlExecute(mySql, objCnn, objTrans)

        Return isUseMemberIDColumn
    End Function

    Public Shared Function GetSummaryHistoryByPrepaidType(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal cardUDID As String, ByVal isFrontTable As Boolean) As DataTable
        Dim mySql, tableName As String

        ' The same grouping query serves both the front table and the final history table.
        If isFrontTable Then tableName = "PrepaidCardHistoryFront" Else tableName = "PrepaidCardHistory"

        ' Returns one row per PrepaidType. For example, rows of type 1 with amounts 100 and 50
        ' plus one row of type 2 with amount 20 give (1, 150) and (2, 20). A UDID with no history
        ' gives an empty table.
        mySql = "Select PrepaidType, Sum(Amount) as TotalAmount From " & tableName & " Where CardUDID = '" & ReplaceSuitableStringForSQL(cardUDID) & "' Group By PrepaidType "

        Return dbUtil.List(mySql, objCnn)
    End Function

    ''' <summary>
    ''' Fills a single-column table with card numbers for the join queries in this class and returns
    ''' the number of rows inserted as counted by sqlExecute. An empty array leaves the table
    ''' created but empty and returns 0.
    ''' </summary>
    Public Shared Function CreateTempTableForListOfCardNo(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal cardNo() As String, ByVal tempTableName As String) As Integer
        Dim mySql, valuesSql As String
        Dim isExecuteSql As Boolean
        Dim i, j, rowsAdded As Integer

        Dim valuesBuilder As New StringBuilder

        '----------------表が既に存在する場合は、一度削除する-----------------------
        mySql = "Drop Table If Exists " & tempTableName
        dbUtil.sqlExecute(mySql, objCnn)

        '-----------------表が存在しないなら、新規作成する--------------------------
        mySql = "Create Table If Not Exists " & tempTableName & "(CardNo varchar(50) NULL); "
        dbUtil.sqlExecute(mySql, objCnn)

        '-----------------CardNo項目のインデックスを追加---------------------------
        mySql = "ALTER TABLE " & tempTableName & " ADD INDEX CardIndex(CardNo) "
        dbUtil.sqlExecute(mySql, objCnn)

        ' Only the statement head; each batch appends its own value groups to this prefix.
        mySql = "Insert INTO " & tempTableName & "(CardNo) VALUES"

        ' The loop runs one step past the last index so that the pass with i equal to Length can
        ' flush whatever remains in the builder before exiting.
        For i = 0 To cardNo.Length
            If cardNo.Length = 0 Then
                isExecuteSql = False
            ElseIf i = cardNo.Length Then
                isExecuteSql = True
            ElseIf j > 5000 Then
                isExecuteSql = True
            Else
                isExecuteSql = False
            End If

            If isExecuteSql Then
                valuesSql = valuesBuilder.ToString
                If valuesSql <> "" Then
                    ' Each value group ends with ", ", so the last two characters are cut before
                    ' the text is joined to the INSERT head.
                    valuesSql = mySql & Mid(valuesSql, 1, Len(valuesSql) - 2)
                    rowsAdded += dbUtil.sqlExecute(valuesSql, objCnn)
                End If

                valuesBuilder = New StringBuilder
                j = 0
            End If

            ' The flush step above must come before this exit, or the final batch would never be
            ' written.
            If i = cardNo.Length Then Exit For
            valuesSql = "('" & ReplaceSuitableStringForSQL(cardNo(i)) & "'), "
            valuesBuilder.Append(valuesSql)

            j = j + 1
        Next

        Return rowsAdded
    End Function

    Public Shared Function CheckExistForListOfCardNo(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal cardNo() As String, ByVal shopID As Integer) As DataTable
        ' Same temp-table pattern as the list lookup, under a separate name so the two can hold
        ' different lists.
        CreateTempTableForListOfCardNo(dbUtil, objCnn, cardNo, "CheckCardNo" & shopID)

        Dim rsData As DataTable
        Dim mySql As String
        ' The inner join returns only cards that exist, and it does not look at Deleted, so
        ' deleted cards count as existing; numbers absent from PrepaidCardInfo are simply missing
        ' from the result.
        mySql = "Select cf.* From PrepaidCardInfo cf, CheckCardNo" & shopID & " c Where cf.CardNo = c.CardNo Order By cf.CardNo "
        rsData = dbUtil.List(mySql, objCnn)

        mySql = "Drop Table If Exists CheckCardNo" & shopID
        dbUtil.sqlExecute(mySql, objCnn)

        Return rsData
    End Function

    ''' <summary>
    ''' Creates one PrepaidCardInfo row per card number for a shop, assigning consecutive CardIDs
    ''' within that ProductLevelID, and returns the total rows inserted.
    ''' </summary>
    Public Shared Function AddNewPrepaidCardInfo(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal cardNo() As String, ByVal shopID As Integer, ByVal insertStaffID As Integer, ByVal insertDate As String) As Integer
        Dim mySql, valuesSql As String
        Dim isExecuteSql As Boolean
        Dim rsData As DataTable
        Dim i, j, nextID, rowsAdded As Integer
        Dim valuesBuilder As New StringBuilder

        ' Reads the next free ID inside the same transaction; for a shop whose highest CardID is
        ' 41 the value is 42.
        mySql = "Select Max(CardID) + 1 as NewCardID From PrepaidCardInfo Where ProductLevelID = " & shopID
        rsData = dbUtil.List(mySql, objCnn, objTrans)

        ' Max over no rows yields a single null row, handled in the next branch; both cases start
        ' numbering at 1.
        If rsData.Rows.Count = 0 Then
            nextID = 1
        ElseIf IsDBNull(rsData.Rows(0)("NewCardID")) Then
            nextID = 1
        Else
            nextID = rsData.Rows(0)("NewCardID")
        End If

        valuesBuilder = New StringBuilder
        ' New cards start with an empty CurrentUDID and the Empty status. insertDate fills both
        ' CreateDate and UpdateDate, and insertStaffID fills both staff columns.
        mySql = "Insert INTO PrepaidCardInfo(CardID, ProductLevelID, CardNo, CurrentUDID, CardStatus, CreateDate, UpdateDate, CreateStaffID, UpdateStaffID) VALUES"

        If cardNo.Length > 0 Then
            j = 0
            For i = 0 To cardNo.Length
                If cardNo.Length = 0 Then
                    isExecuteSql = False
                ElseIf i = cardNo.Length Then
                    isExecuteSql = True
                ElseIf j > 500 Then
                    isExecuteSql = True
                Else
                    isExecuteSql = False
                End If

                If isExecuteSql Then
                    valuesSql = valuesBuilder.ToString
                    If valuesSql <> "" Then
                        valuesSql = mySql & Mid(valuesSql, 1, Len(valuesSql) - 2)
                        rowsAdded += dbUtil.sqlExecute(valuesSql, objCnn, objTrans)
                    End If

                    valuesBuilder = New StringBuilder
                    j = 0
                End If

                If i = cardNo.Length Then Exit For
                valuesSql = "(" & nextID & ", " & shopID & ", '" & ReplaceSuitableStringForSQL(cardNo(i)) & "', '', " & ePrepaidCardStatus.Empty & ", " & insertDate & ", " & insertDate & ", " & insertStaffID & ", " & insertStaffID & "), "
                valuesBuilder.Append(valuesSql)

                ' nextID advances per card, not per batch, so with 42 as the start three cards get
                ' 42, 43 and 44.
                nextID = nextID + 1
                j = j + 1
            Next
        End If

        Return rowsAdded
    End Function
End Class
