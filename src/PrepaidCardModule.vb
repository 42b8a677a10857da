' Looks up a prepaid card either by card number or by card ID and product level, and copies its
' first database row into a Data_PrepaidCardInfo. It then checks whether the card's status allows
' a top-up, return or write-off, and applies the amount change inside one serializable MySQL
' transaction. Both search functions hand their DataTable to InsertPrepaidCardInfo, and
' RefillOrReturnAmountInPrepaidCardProcess runs CheckValidForRefillOrReturnAmount before touching
' the database. A card cycles between Empty and InUsed: a top-up on an Empty card gives it a fresh
' UDID, and a return that takes the balance to zero or below finalizes that UDID and sets the card
' back to Empty. Each function returns False with a message or exception text in resultText, and
' clears resultText on success.
Imports POSDBSQLFront.POSUtilSQL
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports FrontUtil

Module PrepaidCardModule

#Region "Search Card Info"

    'Search card info by card no
    Friend Function SearchCardInfoFromCardNoProcess(ByVal clsVariable As ClassGlobalVariable, _
                                                    ByVal cardNo As String, _
                                                    ByRef prepaidCardInfo As Data_PrepaidCardInfo, _
                                                    ByRef resultText As String) As Boolean

        Dim dtCardInfo As DataTable

        'Get prepaid card info
        dtCardInfo = PrepaidCardSQL.GetPrepaidCardInfo(clsVariable.POSDBUtil, clsVariable.POSConn, _
                                                       cardNo)

        ' A card number with no matching row comes back as False with both IDs set to -1, as
        ' decided in InsertPrepaidCardInfo.
        Return InsertPrepaidCardInfo(clsVariable, dtCardInfo, prepaidCardInfo, resultText)

    End Function

    'Search card info by card id
    Friend Function SearchCardInfoFromCardIDProcess(ByVal clsVariable As ClassGlobalVariable, _
                                                    ByVal cardID As Integer, _
                                                    ByVal cardProductLevelID As Integer, _
                                                    ByRef prepaidCardInfo As Data_PrepaidCardInfo, _
                                                    ByRef resultText As String) As Boolean

        Dim dtCardInfo As DataTable

        'Get prepaid card info
        dtCardInfo = PrepaidCardSQL.GetPrepaidCardInfo(clsVariable.POSDBUtil, clsVariable.POSConn, _
                                                       cardID, cardProductLevelID)

        ' The same ID and product level pair is what every later update in this module uses as the
        ' card's key.
        Return InsertPrepaidCardInfo(clsVariable, dtCardInfo, prepaidCardInfo, resultText)

    End Function

    'Insert prepaid card information
    Friend Function InsertPrepaidCardInfo(ByVal clsVariable As ClassGlobalVariable, _
                                          ByVal dtCardInfo As DataTable, _
                                          ByRef cardInfo As Data_PrepaidCardInfo, _
                                          ByRef resultText As String) As Boolean


        ' The ByRef object is always replaced, so a failed lookup never leaves the caller holding
        ' the previous card's data.
        cardInfo = New Data_PrepaidCardInfo

        ' Only the first row is read. The -1 IDs mark "not found"; on an exception instead, fields
        ' already assigned before the failure keep their values.
        If dtCardInfo.Rows.Count = 0 Then
            cardInfo.iCardID = -1
            cardInfo.iCardProductLevelID = -1
            resultText = "ไม่พบบัตรหมายเลขนี้"
            Return False
        End If

        Try

            cardInfo.iCardID = CInt(dtCardInfo.Rows(0).Item("CardID"))
            cardInfo.iCardProductLevelID = CInt(dtCardInfo.Rows(0).Item("ProductLevelID"))
            ' A null CardNo or CurrentUDID is overwritten with an empty string in the caller's
            ' DataTable row itself, so CStr does not throw on DBNull.
            If IsDBNull(dtCardInfo.Rows(0).Item("CardNo")) = True Then
                dtCardInfo.Rows(0).Item("CardNo") = ""
            End If
            cardInfo.szCardNo = CStr(dtCardInfo.Rows(0).Item("CardNo"))
            If IsDBNull(dtCardInfo.Rows(0).Item("CurrentUDID")) = True Then
                dtCardInfo.Rows(0).Item("CurrentUDID") = ""
            End If
            cardInfo.szCardUDID = CStr(dtCardInfo.Rows(0).Item("CurrentUDID"))
            ' CardStatus, CurrentAmount, DepositAmount and MemberID are converted without a null
            ' check, so a null in any of them throws and ends in the Catch block.
            cardInfo.iCardStatus = CInt(dtCardInfo.Rows(0).Item("CardStatus"))
            cardInfo.fCurrentAmount = CDec(dtCardInfo.Rows(0).Item("CurrentAmount"))
            cardInfo.fDepositAmount = CDec(dtCardInfo.Rows(0).Item("DepositAmount"))
            cardInfo.iMemberID = CInt(dtCardInfo.Rows(0).Item("MemberID"))
            ' A null ExpireDate becomes Nothing, the default Date.
            ' RefillOrReturnAmountInPrepaidCardProcess tests for this value and writes NULL
            ' instead of a date.
            If IsDBNull(dtCardInfo.Rows(0).Item("ExpireDate")) = False Then
                cardInfo.dExpireDate = CDate(dtCardInfo.Rows(0).Item("ExpireDate"))
            Else
                cardInfo.dExpireDate = Nothing
            End If

        Catch ex As Exception
            ' The full exception text, including the stack trace, is returned as the message.
            resultText = ex.ToString
            Return False
        End Try


        resultText = ""

        Return True

    End Function

    'Check validation before allow user to refill or return amount
    Friend Function CheckValidForRefillOrReturnAmount(ByVal clsVariable As ClassGlobalVariable, _
                                                      ByVal prepaidType As Integer, _
                                                      ByRef prepaidCardInfo As Data_PrepaidCardInfo, _
                                                      ByRef resultText As String) As Boolean


        '==== Check for allow to do process or not ====

        Select Case prepaidType
            ' A top-up is accepted both for a first load on an Empty card and for adding to an
            ' InUsed card.
            Case ePrepaidHistoryType.CardTopup
                'Refill Card
                Select Case prepaidCardInfo.iCardStatus
                    Case ePrepaidCardStatus.Empty, ePrepaidCardStatus.InUsed
                        'Allow to refill - no process here
                    Case Else
                        resultText = "บัตรไม่อยู่ในสถานะที่สามารถทำการเติมเงินได้ กรุณาตรวจสอบบัตรอีกครั้ง"
                        Return False
                End Select
            ' Return and write-off need money on the card, so only InUsed passes. Empty gets its
            ' own message because nothing was ever loaded. A prepaidType outside these three cases
            ' skips every check and returns True.
            Case ePrepaidHistoryType.CardReturnAmount, ePrepaidHistoryType.CardWriteOff
                'Return card amount
                Select Case prepaidCardInfo.iCardStatus
                    Case ePrepaidCardStatus.InUsed
                        'Allow to return amount - no process here
                    Case ePrepaidCardStatus.Empty
                        resultText = "บัตรยังไม่มีการเติมเงินเลย ทำให้ไม่สามารถทำการคืนเงินได้ กรุณาตรวจสอบบัตรอีกครั้ง"
                        Return False
                    Case Else
                        resultText = "บัตรไม่อยู่ในสถานะที่สามารถทำการคืนเงินได้ กรุณาตรวจสอบบัตรอีกครั้ง"
                        Return False
                End Select
        End Select

        resultText = ""

        Return True

    End Function

    'Refill or return card amount
    Friend Function RefillOrReturnAmountInPrepaidCardProcess(ByVal clsVariable As ClassGlobalVariable, _
                                                             ByVal updateAmount As Decimal, _
                                                             ByVal prepaidType As Integer, _
                                                             ByVal insertAtComputerID As Integer, _
                                                             ByVal insertAtShopID As Integer, _
                                                             ByVal insertStaffID As Integer, _
                                                             ByRef prepaidCardInfo As Data_PrepaidCardInfo, _
                                                             ByRef resultText As String) As Boolean


        ' newAmount is the balance after this operation. finalizeCard is set when a return or
        ' write-off empties the card.
        Dim newAmount As Decimal
        Dim finalizeCard As Boolean

        Dim newUDID As String
        Dim newExpireDate As String

        Dim currentDateTimeMySQL As String

        Dim transactionID As Integer = 0

        Dim dtCurrentGroupAmount As DataTable
        Dim i As Integer
        Dim totalTopupAmount As Decimal = Decimal.Zero
        Dim totalReturnAmount As Decimal = Decimal.Zero

        Dim transactionComputerID As Integer

        '======== Check for allow to process or not =========
        If CheckValidForRefillOrReturnAmount(clsVariable, prepaidType, prepaidCardInfo, resultText) = False Then
            ' resultText already holds the reason set by the check.
            Return False
        End If
        '===================================================

        transactionComputerID = 0
        Select Case prepaidType
            Case ePrepaidHistoryType.CardReturnAmount, ePrepaidHistoryType.CardWriteOff
                ' Callers pass return and write-off amounts as positive numbers, and they are
                ' negated here. For example, a balance of 100 and a return of 30 give updateAmount
                ' -30 and newAmount 70, and the history row stores -30.
                updateAmount = updateAmount * -1
        End Select

        'Get new amount after refill or return
        '-- in prepaid type which refill card will use minus amount to do
        newAmount = prepaidCardInfo.fCurrentAmount + updateAmount

        'Get UDID if card is free
        If prepaidCardInfo.iCardStatus = ePrepaidCardStatus.Empty Then
            ' An Empty status can only reach this point on a top-up, because the check rejects
            ' Empty for returns. A new GUID therefore starts a new UDID cycle for the card.
            newUDID = CreateNewGUID()
        Else
            newUDID = prepaidCardInfo.szCardUDID
        End If

        'Get expire date for prepare to update
        If prepaidCardInfo.dExpireDate = Nothing Then
            ' The literal text NULL is passed to UpdatePrepaidCardInfo in place of a formatted
            ' date, so that no expiry is kept.
            newExpireDate = "NULL"
        Else
            newExpireDate = FormatDateForMySQL(prepaidCardInfo.dExpireDate)
        End If

        'Get prepaid amount and topup summary before finalize
        Select Case prepaidType 'in ePrepaidHistoryType.CardReturnAmount and ePrepaidHistoryType.CardWriteOff 
            Case ePrepaidHistoryType.CardReturnAmount, ePrepaidHistoryType.CardWriteOff
                'Is  return or writeoff
                If newAmount <= Decimal.Zero Then
                    ' The card is closed whenever the balance reaches zero or goes below it. A
                    ' balance of 50 with a return of 50 gives 0, and a return of 60 gives -10;
                    ' both finalize.
                    finalizeCard = True
                    'Get summary amount by prepaid type
                    dtCurrentGroupAmount = PrepaidCardSQL.GetSummaryHistoryByPrepaidType(clsVariable.POSDBUtil, clsVariable.POSConn, _
                                                                                         prepaidCardInfo.szCardUDID, True)
                    totalReturnAmount = Decimal.Zero
                    totalTopupAmount = Decimal.Zero
                    ' History totals are grouped per prepaid type for the card's current UDID.
                    ' Math.Abs makes both totals positive even though returns are stored as
                    ' negative amounts.
                    For i = 0 To dtCurrentGroupAmount.Rows.Count - 1
                        ' Rows of any other prepaid type are ignored and add to neither total.
                        Select Case dtCurrentGroupAmount.Rows(i).Item("PrepaidType")
                            Case ePrepaidHistoryType.CardReturnAmount, ePrepaidHistoryType.CardWriteOff
                                'Return or Write-Off
                                totalReturnAmount += Math.Abs(dtCurrentGroupAmount.Rows(i).Item("TotalAmount"))
                            Case ePrepaidHistoryType.CardTopup
                                'Topup
                                totalTopupAmount += Math.Abs(dtCurrentGroupAmount.Rows(i).Item("TotalAmount"))
                        End Select
                    Next
                Else
                    finalizeCard = False
                    ' An empty table is assigned only so the variable is never left unset. It is
                    ' not read when finalizeCard is False.
                    dtCurrentGroupAmount = New DataTable
                End If


            Case ePrepaidHistoryType.CardTopup
                'Is top-up
                finalizeCard = False
                dtCurrentGroupAmount = New DataTable

        End Select

        ' The server's clock is used instead of the local one, and it is read once so every row
        ' written below carries the same timestamp.
        currentDateTimeMySQL = FormatDateTimeForMySQL(GetServerCurrentDateTime(clsVariable.POSDBUtil, clsVariable.POSConn))
        ' Every write below joins this serializable transaction, so either the whole refill or
        ' return lands or none of it does.
        Dim transaction As MySqlTransaction = clsVariable.POSConn.BeginTransaction(IsolationLevel.Serializable)   'Do update and refill point

        Try

            ' A first top-up must create the amount detail row under the new UDID and mark the
            ' card InUsed before the history row is written against that UDID.
            If prepaidType = ePrepaidHistoryType.CardTopup AndAlso _
               prepaidCardInfo.iCardStatus = ePrepaidCardStatus.Empty Then
                'Case new card - insert into prepaid card amount detail
                PrepaidCardSQL.AddNewPrepaidCardAmountDetail(clsVariable.POSDBUtil, clsVariable.POSConn, transaction, _
                                                             newUDID, _
                                                             prepaidCardInfo.iCardID, _
                                                             prepaidCardInfo.iCardProductLevelID, _
                                                             FormatDateForMySQL(clsUtilData.POSCurrentDate), _
                                                             currentDateTimeMySQL)

                'Update current UDID and card status in prepaid card info
                PrepaidCardSQL.SetCurrentUDIDAndCardStatusInPrepaidCardInfo(clsVariable.POSDBUtil, clsVariable.POSConn, transaction, _
                                                                            prepaidCardInfo.iCardID, prepaidCardInfo.iCardProductLevelID, _
                                                                            newUDID, ePrepaidCardStatus.InUsed, _
                                                                            currentDateTimeMySQL, insertStaffID)

            End If


            'Insert into prepiad card history front
            PrepaidCardSQL.InsertPrepaidCardHistoryFront(clsVariable.POSDBUtil, clsVariable.POSConn, transaction, _
                                                         prepaidCardInfo.iCardID, prepaidCardInfo.iCardProductLevelID, newUDID, _
                                                         updateAmount, prepaidCardInfo.fCurrentAmount, prepaidType, _
                                                         transactionID, transactionComputerID, clsUtilData.POSCurrentSessionID, _
                                                         clsUtilData.POSComputerID, "", insertStaffID, _
                                                         currentDateTimeMySQL, insertAtShopID, insertAtComputerID)

            'Update new amount and expire date in prepaid card info and update current UDID
            PrepaidCardSQL.UpdatePrepaidCardInfo(clsVariable.POSDBUtil, clsVariable.POSConn, transaction, _
                                                 prepaidCardInfo.iCardID, prepaidCardInfo.iCardProductLevelID, _
                                                 newAmount, prepaidCardInfo.fDepositAmount, prepaidCardInfo.iMemberID, _
                                                 newExpireDate, currentDateTimeMySQL, insertStaffID)

            ' Finalizing happens only on a return or write-off, so szCardUDID still equals newUDID
            ' here. The detail is closed with the totals gathered before the transaction, then the
            ' card is released with an empty UDID.
            If finalizeCard = True Then
                'Finalize the update amount detail
                PrepaidCardSQL.FinalizePrepaidCardAmountDetail(clsVariable.POSDBUtil, clsVariable.POSConn, transaction, _
                                                               prepaidCardInfo.szCardUDID, totalTopupAmount, totalReturnAmount, _
                                                               prepaidCardInfo.fDepositAmount, "", _
                                                               FormatDateForMySQL(clsUtilData.POSCurrentDate), _
                                                               currentDateTimeMySQL)

                'Transfer prepaid history front to real history
                PrepaidCardSQL.TransferPrepaidHistoryFrontToToRealTable(clsVariable.POSDBUtil, clsVariable.POSConn, transaction, _
                                                                        prepaidCardInfo.szCardUDID)

                'Update current UDID and card status in prepaid card info
                PrepaidCardSQL.SetCurrentUDIDAndCardStatusInPrepaidCardInfo(clsVariable.POSDBUtil, clsVariable.POSConn, transaction, _
                                                                            prepaidCardInfo.iCardID, prepaidCardInfo.iCardProductLevelID, _
                                                                            "", ePrepaidCardStatus.Empty, _
                                                                            currentDateTimeMySQL, insertStaffID)

            End If

            ' The in-memory card info is only changed after this commit succeeds.
            transaction.Commit()

        Catch ex As Exception
            ' After a rollback the caller's prepaidCardInfo is still as it was before the call,
            ' because nothing in it has been modified yet.
            transaction.Rollback()
            resultText = ex.ToString
            Return False
        End Try


        ' These lines mirror the committed database state, so a follow-up operation on the same
        ' object sees the right status and UDID without searching again.
        If finalizeCard = True Then
            prepaidCardInfo.iCardStatus = ePrepaidCardStatus.Empty
            prepaidCardInfo.szCardUDID = ""
        Else
            prepaidCardInfo.iCardStatus = ePrepaidCardStatus.InUsed
            prepaidCardInfo.szCardUDID = newUDID
        End If

        ' The caller's balance is updated to the value just written by UpdatePrepaidCardInfo.
        prepaidCardInfo.fCurrentAmount = newAmount

        resultText = ""
        Return True

    End Function

#End Region

End Module
