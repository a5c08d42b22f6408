' Answers permission and approval questions for document modules, and records approval requests
' and messages. Every step is SQL built as a string and run by the QCommon instance against the
' database named by dbName. GetUserAccess reads a user's role access, and CheckIfNeedsApproval
' tests the user's active approval templates against line discounts. SendNotification picks a
' template and stage for a draft, writes one appstatus row and one AlertNotification per stage
' user, then updates the draft header's approval columns. TaggedAsPrinted and SendNotification
' find the header table through GetTable, and SendMessage writes a standalone alert.
Imports System.Data
Imports DRARITEC_Core

Namespace QAccess
Public Class UserAccess
    ''' <summary>
    ''' Every query and statement in this class goes through this one instance; dbName is passed on
    ''' each call to choose the database.
    ''' </summary>
    Private QObjCommon As New QCommon
    ''' <summary>
    ''' Values are explicit and are what reaches the database: concatenated into SQL a member
    ''' becomes its number, so SalesOrder is written as '34' wherever moduleID is compared or
    ''' stored.
    ''' </summary>
    Enum QObjModules
        SalesOrder = 34
        Delivery = 35
        Returns = 36
        ARInvoice = 39
        ARReserve = 58
        ARDownpayment = 59
        ARCreditMemo = 60
        PurchaseOrder = 23
        GRPO = 24
        GoodsReturn = 25
        APInvoice = 40
        APReserve = 53
        APDownpayment = 52
        APCreditMemo = 54
        IncomingPayment = 42
        OutgoingPayment = 41
        TransferOut = 27
        TransferIn = 28
        InventoryTransFer = 66
        PickAndPack = 62
        PickList = 63
        SalesOpportunity = 68
        SalesQuotation = 33
        GoodsIssue = 31
        GoodsReceipt = 32
        BillOfMaterials = 43
        ProductionOrder = 44
        IssueForProduction = 45
        ReceiptFromProduction = 46
        ParentProduction = 74
        JournalEntry = 81
        Dispatch = 85
        PurchaseRequest = 78
        SalesOrderTagging = 84


    End Enum

    Enum AccessType
        NoAccess = 0
        [ReadOnly] = 1
        FullAccess = 2
    End Enum

    ''' <summary>
    ''' Returns NoAccess when no role row matches the module or the stored text is null or
    ''' unrecognised; with several matching rows the loop keeps the last one read.
    ''' </summary>
    Function GetUserAccess(ByVal usercd As String, ByVal moduleID As QObjModules, ByVal dbName As String) As AccessType
        Dim ret As AccessType = AccessType.NoAccess
        Dim sqlStmt As String = ""
        Dim DS As New DataTable

        ' Doubling quotes keeps the user code inside one SQL string literal; ifnull turns a null
        ' AccessType into 'NoAccess', which falls to Case Else.
        sqlStmt = "Select ifnull(AccessType,'NoAccess')  as  AccessType " &
                  "From users u " &
                  " Join Roles r on u.roleID=r.roleID" &
                  " Join roleaccess ra on ra.roleID=r.roleID  " &
                  "Where u.usercd='" & Replace(usercd, "'", "''") & "'   " &
                  " and ra.moduleID = '" & moduleID & "' "

        DS = QObjCommon.GetSQLQuery(sqlStmt, dbName)
        For Each DR In DS.Rows
            Select Case DR("AccessType")
                Case "ReadOnly"
                    ret = AccessType.ReadOnly
                Case "FullAccess"
                    ret = AccessType.FullAccess
                Case Else
                    ret = AccessType.NoAccess
            End Select
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Returns True at the first active template for this user and module that has conds 'N', or
    ''' conds 'Y' with a CondId 4, opCode 1 condition whose limit is below a discount this user
    ''' entered on transNo; otherwise False, including when no template matches.
    ''' </summary>
    Function CheckIfNeedsApproval(ByVal usercd As String, ByVal moduleID As QObjModules, ByVal dbName As String, Optional ByVal transNo As String = "") As Boolean
        Dim sqlStmt As String = ""
        Dim DS As New DataTable
        Dim DS_ApproverDiscountRate As New DataTable

        ' opValue keeps 12 characters from the 5th and is later read with CDbl, so a value that
        ' does not convert raises out of this method; a template with several apptemp4 conditions
        ' yields one row per condition.
        sqlStmt = "SELECT t0.wtmcode, 
                                t0.conds, 
                                t4.CondId, 
                                t4.opCode, 
                                SUBSTRING(t4.opValue, 5, 12) AS opValue
                         FROM appTemplate t0 
                         JOIN apptemp1 t1 ON t0.wtmCode = t1.wtmcode
                         JOIN apptemp3 t3 ON t0.wtmCode = t3.wtmcode
                         JOIN apptemp4 t4 ON t0.wtmCode = t4.wtmCode
                         JOIN Users u ON t1.userID = u.userID
                         WHERE t0.isactive = 1 
                         AND u.usercd = '" & Replace(usercd, "'", "''") & "'
                         AND t3.transType = '" & moduleID & "' "

        DS = QObjCommon.GetSQLQuery(sqlStmt, dbName)

        For Each DR In DS.Rows
            ' Rows are checked in query order; a 'Y' row whose condition does not trigger lets the
            ' scan go on to the next row.
            If DR("conds") = "N" Then
                Return True
            ElseIf DR("conds") = "Y" Then
                If DR("CondId") = 4 Then
                    If DR("opCode") = 1 Then
                        sqlStmt = "SELECT discount  
                                             FROM salesorderl 
                                             WHERE transNo = '" & Replace(transNo, "'", "''") & "' 
                                             AND usercd = '" & Replace(usercd, "'", "''") & "' "
                        DS_ApproverDiscountRate = QObjCommon.GetSQLQuery(sqlStmt, dbName)
                        If DS_ApproverDiscountRate.Rows.Count > 0 Then
                            For Each DR_ApproverDiscountRate In DS_ApproverDiscountRate.Rows
                                ' Strictly greater: with opValue 10, a discount of 10 does not
                                ' trigger but 10.5 does.
                                If CDbl(DR_ApproverDiscountRate("discount")) > CDbl(DR("opValue")) Then
                                    Return True
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns True whenever the update runs without an exception, even if no row changes because
    ''' the document is already printed or transNo is unknown; False when the module has no table
    ''' name or the statement fails.
    ''' </summary>
    Function TaggedAsPrinted(ByVal moduleID As QObjModules, ByVal transNo As String, ByVal usercd As String, ByVal dbName As String) As Boolean
        Dim sqlStmt As String = ""
        Dim Tbl As String = GetTable(moduleID, dbName)

        If Trim(Tbl) <> "" Then
            ' The ifnull(IsPrinted,0) = 0 filter makes the first print stick, so later calls never
            ' overwrite printedByUser or dtPrinted.
            sqlStmt = "Update " & Tbl & " " &
                              "Set    IsPrinted = '1', " &
                              "   printedByUser = '" & Replace(Trim(usercd), "'", "''") & "', " &
                              "   dtPrinted = now() " &
                              "Where transno = '" & Replace(transNo, "'", "''") & "' " &
                              "   and ifnull(IsPrinted,0) = 0 "
            Try
                QObjCommon.RunSQL(sqlStmt, dbName)
                Return True

            Catch ex As Exception
                Return False
            End Try

        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' No menu row gives an empty string, a null column gives '' through ifnull, and with several
    ''' rows the last one read wins; the Integer parameter accepts a QObjModules member directly.
    ''' </summary>
    Private Function GetTable(ByVal moduleID As Integer, ByVal dbName As String) As String
        Dim ret As String = ""
        Dim sqlStmt As String = ""
        Dim DS As New DataTable


        sqlStmt = "SELECT  ifnull(tableHeader,'') as tableHeader " &
                          "FROM menu   " &
                          "Where menuID = '" & moduleID & "' "


        DS = QObjCommon.GetSQLQuery(sqlStmt, dbName)
        For Each DR In DS.Rows
            ret = DR("tableHeader")
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Returns 1 when the user is on no active template for the module, -1 when an appstatus or
    ''' alert insert throws, and 0 otherwise; only the first template row is acted on because the
    ''' loop body ends in Return 0.
    ''' </summary>
    Function SendNotification(ByVal usercd As String, ByVal moduleID As QObjModules, ByVal transNo As String, _
                                          ByVal remarks As String, ByVal dbName As String) As Integer

        Dim sqlStmt As String = ""
        Dim currentDept As String = ""
        Dim DS As New DataTable
        Dim DSAll As New DataTable


        sqlStmt = "SELECT IFNULL(departmentCode, '') AS departmentCode FROM users WHERE usercd = '" & Replace(usercd, "'", "''") & "'"
        DSAll = QObjCommon.GetSQLQuery(sqlStmt, dbName)
        If DSAll.Rows.Count > 0 Then
            currentDept = DSAll.Rows(0)("departmentCode").ToString()
        End If

        ' noofStage counts the template's stages in apptemp2 and is later written to the header's
        ' noOfStages; the usercd test limits rows to templates that list this user.
        sqlStmt = "SELECT  t0.wtmcode, " &
                    "        ifnull((select Count(wstcode) from apptemp2 where wtmCode=t0.wtmCode),0) as noofStage, " &
                    "        t0.conds " &
                    "FROM appTemplate t0 " &
                    " JOIN apptemp1 t1 on t0.wtmCode = t1.wtmcode" &
                    " JOIN apptemp3 t3 on t0.wtmCode = t3.wtmcode " &
                    " Left Join Users u on t1.userID = u.userID " &
                    "Where t0.isactive= 1   " &
                    " And u.usercd = '" & Replace(usercd, "'", "''") & "'   " &
                    " and t3.transType = '" & moduleID & "' "


        DS = QObjCommon.GetSQLQuery(sqlStmt, dbName)
        For Each DR In DS.Rows
            Dim DS1 As New DataTable
            Dim WtmCode As String = ""
            Dim DS2 As New DataTable
            Dim noOfStages As Integer = 0
            Dim SortID As Integer = 0
            Dim docDate As Date?

            noOfStages = DR("noofStage")

            sqlStmt = "SELECT  ifnull(approvalStat,0) as approvalStat, " &
                        "        ifnull(noOfStages,0) as noOfStages, " &
                        "        ifnull(currentStage,0) as currentStage, " &
                        "        documentDate, " &
                        "        totalBeforeDiscount " &
                        "        /*discountPercentage*/ " &
                        "FROM " & GetTable(moduleID, dbName) & " " &
                        " Where draftNo = '" & Replace(transNo, "'", "''") & "' "

            DS2 = QObjCommon.GetSQLQuery(sqlStmt, dbName)

            For Each DR2 In DS2.Rows

                ' Only the first header row is used (Exit For below); with none, SortID stays 0
                ' and WtmCode empty. Status '0' or '4' starts at stage 1 of the user's template;
                ' any other status moves on from currentStage, through the conditions or, when
                ' conds is not 'Y', by adding one, so currentStage 2 gives SortID 3.
                If Trim(DR2("approvalStat")) = "0" Or Trim(DR2("approvalStat")) = "4" Then
                    SortID = 1
                    WtmCode = DR("wtmCode")
                Else

                    If DR("conds") = "Y" Then


                        ' This reads the conditions of this template only. opValue is cut to 12
                        ' characters starting at the 5th, and the result must convert with CDbl.
                        sqlStmt = "SELECT WtmCode, " &
                                  "       CondId, " &
                                  "       opCode, " &
                                  "       SUBSTRING(opValue, 5, 12) AS opValue " &
                                  "FROM apptemp4 " &
                                  "WHERE WtmCode = '" & DR("wtmcode") & "' "
                        DS1 = QObjCommon.GetSQLQuery(sqlStmt, dbName)

                        If DS1.Rows.Count > 0 Then
                            ' Iteration stays on the condition rows read above even though DS1 is
                            ' reassigned inside the loop; later conditions can overwrite SortID
                            ' and WtmCode set by earlier ones.
                            For Each DR1 In DS1.Rows
                                Dim total As Double = DR2("totalBeforeDiscount")

                                ' The first line over the limit sets SortID 2 and WtmCode and ends
                                ' the scan; if no line is over, WtmCode is the user's template.
                                If DR1("opCode") = "1" Then 'Discount.
                                    ' Unlike CheckIfNeedsApproval, every line of transNo is read,
                                    ' whoever entered it.
                                    sqlStmt = "SELECT discount  " &
                                             "FROM salesorderl " &
                                             "WHERE transNo = '" & Replace(transNo, "'", "''") & "' "
                                    DSAll = QObjCommon.GetSQLQuery(sqlStmt, dbName)
                                    If DSAll.Rows.Count > 0 Then
                                        For Each dr_rate In DSAll.Rows
                                            If CDbl(dr_rate("discount")) > CDbl(DR1("opValue")) Then
                                                ' Takes the WtmCode of the first apptemp4 row with
                                                ' this opCode, which need not be the current
                                                ' template; Rows(0) has a row to read because the
                                                ' current condition itself matches.
                                                sqlStmt = "SELECT WtmCode FROM apptemp4 WHERE opCode = '" & DR1("opCode") & "'"
                                                DS1 = QObjCommon.GetSQLQuery(sqlStmt, dbName)
                                                SortID = 2
                                                WtmCode = DS1.Rows(0)("WtmCode")
                                                Exit For
                                            Else
                                                WtmCode = DR("wtmcode")
                                            End If
                                        Next
                                    End If
                                ElseIf DR1("opCode") = "4" Then
                                    ' Less-than-or-equal: with opValue 5000, a totalBeforeDiscount
                                    ' of 5000 moves to SortID 2, while 5000.01 only resets WtmCode
                                    ' to the user's template and leaves SortID as it was.
                                    If total <= CDbl(DR1("opValue")) Then
                                        sqlStmt = "SELECT WtmCode FROM apptemp4 WHERE opCode = '" & DR1("opCode") & "'"
                                        DS1 = QObjCommon.GetSQLQuery(sqlStmt, dbName)
                                        SortID = 2
                                        WtmCode = DS1.Rows(0)("WtmCode")
                                    Else
                                        WtmCode = DR("wtmcode")
                                    End If
                                Else
                                    SortID = CInt(CDbl(DR2("currentStage")) + 1)
                                    WtmCode = DR("wtmcode")
                                End If

                            Next
                        End If
                    Else
                        SortID = CInt(CDbl(DR2("currentStage")) + 1)
                        WtmCode = DR("wtmcode")
                    End If
                End If

                ' When documentDate is not a date, docDate stays Nothing and the appstatus insert
                ' writes SQL null for DocDate.
                If IsDate(DR2("documentDate")) Then
                    docDate = CDate(DR2("documentDate"))
                Else
                    docDate = Nothing
                End If

                Exit For
            Next

            ' Lists the users of the chosen stage: appstagel rows whose wstcode belongs to the
            ' template with the computed SortID; fromUserID falls back to '0' for an unknown
            ' sender. With no rows nothing is inserted, but the header update still runs.
            sqlStmt = "Select  " &
                        "IfNull((select userid from users " &
                        "where usercd = '" & Replace(usercd, "'", "''") & "'),'0') as fromUserID, " &
                        "         sl.userID As toUserID, " &
                        "          u.usercd as toUsercd, " &
                        "          sl.wstcode, " &
                        "         s.MaxReqr, " &
                        "          s.MaxRejReqr " &
                        " From appstagel sl " &
                        " left Join apptemp2 t on t.wstcode=sl.wstcode " &
                        " Left join users u on sl.userID=u.userID " &
                        " left Join appstage s on s.wstcode=sl.wstcode " &
                        " Where  t.wtmcode = '" & WtmCode & "' " &
                        "   and SortID = '" & SortID & "' "


            Dim WstCode As String = ""
            DS1 = QObjCommon.GetSQLQuery(sqlStmt, dbName)

            For Each DR1 In DS1.Rows
                WstCode = DR1("wstcode")

                Try
                    ' Each stage user gets its own row with Status 'P', CurrStep set to the stage
                    ' code, and the stage's MaxReqr and MaxRejReqr copied in.
                    sqlStmt = "Insert Into appstatus " & _
                                "(   WtmCode, " & _
                                "    fromuserID, " & _
                                "    transNo, " & _
                                "    ObjType, " & _
                                "    DocDate, " & _
                                "    CurrStep, " & _
                                "    Status, " & _
                                "    Remarks, " & _
                                "    toUserID, " & _
                                "    dtAdded, " & _
                                "    MaxReqr, " & _
                                "    MaxRejReqr " & _
                                ") values " & _
                                "(    '" & WtmCode & "', " & _
                                "    '" & DR1("fromuserID") & "', " & _
                                "   '" & Replace(transNo, "'", "''") & "', " & _
                                "   '" & moduleID & "', " & _
                                "   " & IIf(IsDate(docDate), "'" & Format(docDate, "yyyy-MM-dd") & "'", "null") & ", " & _
                                "   '" & WstCode & "', " & _
                                "   'P', " & _
                                "   '" & Replace(remarks, "'", "''") & "', " & _
                                "   '" & DR1("toUserID") & "', " & _
                                "   now(), " & _
                                "   '" & DR1("MaxReqr") & "', " & _
                                "   '" & DR1("MaxRejReqr") & "' " & _
                                ") "

                    QObjCommon.RunSQL(sqlStmt, dbName)

                    'After insertion into appstatus, insert the alert notification.

                    Dim DS_appstatus As New DataTable
                    Dim appStatusWddCode As Long
                    ' The new row's WddCode is taken as the highest for this sender and receiver
                    ' pair, linking the alert below to it; this depends on WddCode growing with
                    ' each insert.
                    sqlStmt = "Select WddCode From appstatus " &
                              "Where fromuserID = '" & DR1("fromuserID") & "' " &
                              "   and toUserID = '" & DR1("toUserID") & "' " &
                              "Order by WddCode desc " &
                              "Limit 1 "

                    DS_appstatus = QObjCommon.GetSQLQuery(sqlStmt, dbName)
                    For Each DR_appstatus In DS_appstatus.Rows
                        appStatusWddCode = CLng(DR_appstatus("WddCode"))
                    Next

                    sqlStmt = "Insert Into AlertNotification " &
                                  "(   AlertType, " &
                                  "    Priority, " &
                                  "    Subject, " &
                                  "    UserText, " &
                                  "    fromUsercd, " &
                                  "    dtAdded, " &
                                  "    isOpened, " &
                                  "    toUserCd, " &
                                  "    isActive, " &
                                  "    fromModuleID, " &
                                  "    transNo, " &
                                  "    WddCode " &
                                  ") values " &
                                  "(    'M', " &
                                  "    'M', " &
                                  "    'Request for Document Approval', " &
                                  "    '" & Replace(remarks, "'", "''") & "', " &
                                  "    '" & Replace(usercd, "'", "''") & "', " &
                                  "    now(), " &
                                  "    '0', " &
                                  "    '" & Replace(DR1("toUsercd"), "'", "''") & "', " &
                                  "    '1', " &
                                  "    '" & moduleID & "', " &
                                  "    '" & Replace(transNo, "'", "''") & "', " &
                                  "    '" & appStatusWddCode & "' " &
                                  ") "

                    QObjCommon.RunSQL(sqlStmt, dbName)

                Catch ex As Exception
                    ' Returning here skips the remaining stage users and the header update; rows
                    ' already inserted for earlier users stay in place.
                    Return -1
                End Try

            Next

            ' Runs after all stage users; it sits outside the Try, so a failure here raises
            ' instead of returning -1.
            sqlStmt = "Update " & GetTable(moduleID, dbName) & " set " &
                         "   approvalStat = '1', " &
                         "   noOfStages = '" & noOfStages & "', " &
                         "  currentStage = '" & SortID & "' " &
                         "Where draftno = '" & Replace(transNo, "'", "''") & "' "
            QObjCommon.RunSQL(sqlStmt, dbName)
            Return 0
        Next
        Return 1
    End Function

    ''' <summary>
    ''' Writes one alert with WddCode '0', tied to no approval row; returns 0 on success, -1 on any
    ''' exception. An omitted moduleID is the enum's zero value, so fromModuleID becomes '0'.
    ''' </summary>
    Function SendMessage(ByVal fromUsercd As String, ByVal toUsercd As String, ByVal subject As String, _
                                          ByVal remarks As String, ByVal dbName As String, _
                                         Optional ByVal moduleID As QObjModules = Nothing, Optional ByVal transNo As String = "") As Integer

        Dim sqlStmt As String = ""

        Try

            sqlStmt = "Insert Into AlertNotification " &
              "(   AlertType, " &
              "    Priority, " &
              "    Subject, " &
              "    UserText, " &
              "    fromUsercd, " &
              "    dtAdded, " &
              "    isOpened, " &
              "    toUserCd, " &
              "    isActive, " &
              "    fromModuleID, " &
              "    transNo, " &
              "    WddCode " &
              ") values " &
              "(    'M', " &
              "    'M', " &
              "    '" & Replace(subject, "'", "''") & "', " &
              "    '" & Replace(remarks, "'", "''") & "', " &
              "    '" & Replace(fromUsercd, "'", "''") & "', " &
              "    now(), " &
              "    '0', " &
              "    '" & Replace(toUsercd, "'", "''") & "', " &
              "    '1', " &
              "    '" & moduleID & "', " &
              "    '" & Replace(transNo, "'", "''") & "', " &
              "    '0' " &
              ") "

            QObjCommon.RunSQL(sqlStmt, dbName)

            Return 0

        Catch ex As Exception
            Return -1
        End Try
    End Function

End Class
End Namespace
