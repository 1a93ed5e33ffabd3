' Shared helper functions for a module that reads its data through ISAFConnect and ISAFObject
' record sets: currency conversion, SQL-ready number text, searching WHERE text outside quotes,
' mapping document names to row, table, ID-field and system names, balance dates, late-payment
' penalties, working-day counts and the current user's employee ID. The functions share no state;
' each database helper opens its own read-only record set through mSAFConnect.Parent.InitObject
' and releases it before returning. Option Compare Text makes every string "=" and Select Case
' comparison below case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Partial Public Module SAFServFunctions

#Region "SQL Format Functions"

    ''' <summary>
    ''' Converts Amount with the currency's rate and returns the converted value; RefAmount receives
    ''' that value divided by CurRate for the base currency. If the currency row is missing, both
    ''' results stay equal to Amount. For example, Amount 100 with a rate of 2 returns 200.
    ''' </summary>
    Public Function Convert(ByVal mSAFConnect As ISAFConnect, ByVal curID As Integer, ByVal ConvDate As Date, _
                            ByVal Amount As Decimal, Optional ByRef RefAmount As Decimal = 0) As Decimal
        Dim dbFRate As Double
        Dim RetVal As Double

        Dim mDocCur As ISAFObject
        Dim mDocCurValue As ISAFObject

        Convert = Amount
        RefAmount = Amount

        mDocCur = mSAFConnect.Parent.InitObject("SELECT DivThreshold, FixedRate FROM GRCurrency WHERE ID=" & CStr(curID), "", "", "", SAFRecordSetType.rsReadOnly)

        With mDocCur
            If .EOF Then
                mDocCur = Nothing
                Exit Function
            End If

            ' FixedRate is the default rate; it is replaced only when DivThreshold is nonzero and
            ' a GRCurValue row exists for exactly ConvDate.
            dbFRate = .Field("FixedRate")

            If CDec(.Field("DivThresHold")) <> 0 Then
                mDocCur = Nothing
                mDocCurValue = mSAFConnect.Parent.InitObject("SELECT ConversionRate FROM GRCurValue WHERE IDGRCurrency=" & CStr(curID) & " AND ChangeDate=" _
                                & SQLDate(ConvDate, False, False), "", "", "", SAFRecordSetType.rsReadOnly)

                If Not mDocCurValue.EOF Then
                    dbFRate = mDocCurValue.Field("ConversionRate")
                End If
                mDocCurValue = Nothing
            End If
        End With

        mDocCur = Nothing
        RetVal = Amount * dbFRate
        ' The base currency ID comes from the GRCurrency/BaseCurrency option, with 0 as its
        ' default.
        RefAmount = RetVal / CurRate(mSAFConnect, mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0, False), ConvDate)
        Convert = RetVal
    End Function

    ''' <summary>
    ''' Builds the text of a number for SQL. Values that implement ISAFParams are read through
    ''' ParamsValue first. Only the first comma becomes a dot, so "12,5" becomes "12.5".
    ''' </summary>
    Public Function SQLDouble(ByVal Num) As String
        Dim retPos As Integer

        Dim retVal As String

        retVal = ""
        If TypeOf Num Is ISAFParams Then
            retVal = ParamsValue(Num)
        Else
            retVal = CStr(Num)
        End If
        retPos = InStr(retVal, ",", CompareMethod.Text)

        If retPos > 0 Then
            retVal = Left(retVal, retPos - 1) & "." & Mid(retVal, retPos + 1)
        End If

        SQLDouble = retVal

    End Function
#End Region

#Region "String comparison function"

    ''' <summary>
    ''' Returns the 1-based position of pSearch in pOrigStr, but only where it lies outside quotes.
    ''' It returns 0 when the text is empty or no unquoted match exists, and pStart when pSearch is
    ''' empty.
    ''' </summary>
    Public Function InWhereStr(ByVal pOrigStr As String, ByVal pSearch As String, _
            Optional ByVal pStart As Integer = 1) As Integer

        Dim RetPos As Integer
        Dim lPos As Integer
        Dim i As Integer

        Dim ArrDoubleQuoted() As String
        Dim ArrSingleQuoted() As String

        RetPos = 0
        If pOrigStr.Length = 0 Then
            RetPos = 0
            InWhereStr = RetPos
            Exit Function
        End If

        If Len(pSearch) = 0 Then
            RetPos = pStart
            InWhereStr = RetPos
            Exit Function
        End If

        lPos = InStr(pStart, pOrigStr, pSearch, CompareMethod.Text)
        If lPos > 0 Then

            ' Splitting on the quote character gives outside-quote pieces at even indexes and
            ' quoted pieces at odd indexes. The last piece also counts as outside, which covers a
            ' quote that is never closed.
            ArrDoubleQuoted = Split(pOrigStr, """", , CompareMethod.Binary)
            ArrSingleQuoted = Split(pOrigStr, "'", , CompareMethod.Binary)

            ' From here pStart no longer holds the caller's start; it tracks where each piece
            ' begins in pOrigStr.
            pStart = 1

            ' Double quotes take priority. Single quotes are checked only when there are fewer
            ' than two double quotes. With neither kind present, the first match found by InStr is
            ' returned.
            If UBound(ArrDoubleQuoted, 1) > 1 Then

                For i = 0 To UBound(ArrDoubleQuoted, 1)
                    ' In this branch, adding i accounts for the quote characters dropped by Split,
                    ' because pStart advances by the piece length alone.
                    If (lPos >= pStart + i) And (lPos < (pStart + Len(ArrDoubleQuoted(i)) + i)) Then
                        If ((i Mod 2) = 0) Or (i = UBound(ArrDoubleQuoted, 1)) Then
                            RetPos = lPos
                            Exit For
                        Else
                            ' A match inside a quoted piece restarts the search just after the
                            ' closing quote. If nothing is found, lPos becomes 0 and no later
                            ' piece can match it.
                            lPos = InStr(pStart + Len(ArrDoubleQuoted(i)) + i + 1, pOrigStr, pSearch, CompareMethod.Text)
                        End If
                    End If
                    pStart = pStart + Len(ArrDoubleQuoted(i))
                Next i

            ElseIf UBound(ArrSingleQuoted, 1) > 1 Then
                For i = 0 To UBound(ArrSingleQuoted, 1)
                    ' Example: in "a='x' AND b", searching "AND" gives lPos 7. The pieces "a=",
                    ' "x" and " AND b" start at 1, 4 and 6, so the match lies in piece 2, which is
                    ' even, and 7 is returned.
                    If (lPos >= pStart) And (lPos < (pStart + Len(ArrSingleQuoted(i)))) Then
                        If ((i Mod 2) = 0) Or (i = UBound(ArrSingleQuoted, 1)) Then
                            RetPos = lPos
                            Exit For
                        Else
                            lPos = InStr(pStart + Len(ArrSingleQuoted(i)) + 1, pOrigStr, pSearch, CompareMethod.Text)
                        End If
                    End If
                    pStart = pStart + Len(ArrSingleQuoted(i)) + 1
                Next i

            Else
                RetPos = lPos
            End If
        Else
            RetPos = 0
        End If
        InWhereStr = RetPos
    End Function

#End Region

#Region "Functions common for multiple modules"

    ''' <summary>
    ''' Returns the row-table name for a document name. Input is trimmed and upper-cased, and a name
    ''' already ending in ROW comes back unchanged in upper case. Unmapped names get "Row" appended,
    ''' so "sdorder" becomes "SDORDERRow".
    ''' </summary>
    Public Function GetRowName(ByVal DocName As String) As String
        Dim Tmps As String

        Tmps = ""
        Tmps = UCase(Trim(DocName))

        If Right(Tmps, 3) = "ROW" Then
            GetRowName = Tmps
            Exit Function
        End If

        Select Case Tmps
            Case "SDCONSIGNMD", "PDRECEIPTD", "DDMOVEMENT", _
                    "DDCOSTINVD", "SDEXPENSED", "DDPRODUCTION"
                GetRowName = "DDStoreDRow"
            Case "VDBANK", "VDCASH", "VDBALANCEDOC"
                GetRowName = "VDVoucherRow"
            Case "CADOCUMENT", "CDAMORTIZING", "CDCONSUMPTION", _
                    "CDMOVEMENT", "CDREBUILDING", "CDRECEIPTS"
                GetRowName = "CADocRow"
            ' Mixed-case labels such as "DDOrder" still match the upper-cased value because of
            ' Option Compare Text.
            Case "DDOrder"
                GetRowName = "PDOrderRow"
            Case "WDocument", "WDAccount", "WDHoldback", "WDPayout"
                GetRowName = "WDocumentRow"
            Case "WPTaxRetINF1_09"
                GetRowName = "WPTaxRetINF1Row_09"
            Case "GDDPurchase"
                GetRowName = "GDDraftRow"
            Case Else
                GetRowName = Tmps & "Row"
        End Select

    End Function

    ''' <summary>
    ''' Maps a document name to the table that stores it, and returns unmapped names unchanged. The
    ''' input is not trimmed, but each comparison ignores case because of Option Compare Text.
    ''' </summary>
    Public Function GetTableName(ByVal TableName As String) As String
        'Get table name
        On Error Resume Next

        If (TableName = "VDCASH") Or (TableName = "VDBANK") Or (TableName = "VDBALANCEDOC") Then
            GetTableName = "VDVoucher"
            Exit Function

        ElseIf TableName = "DDPRODUCTION" Then
            GetTableName = "DDMovement"
            Exit Function

        ElseIf (TableName = "CDAMORTIZING") Or (TableName = "CDCONSUMPTION") _
            Or (TableName = "CDMOVEMENT") Or (TableName = "CDREBUILDING") _
            Or (TableName = "CDRECEIPTS") Then
            GetTableName = "CADocument"
            Exit Function

        ElseIf (TableName = "WDACCOUNT") Or (TableName = "WDHOLDBACK") Or _
            (TableName = "WDPAYOUT") Then
            GetTableName = "WDocument"
            Exit Function

        ElseIf TableName = "BDBookingRep" Then
            GetTableName = "BDBookingO"
            Exit Function

        ElseIf TableName = "DDORDER" Then
            GetTableName = "PDORDER"
            Exit Function

        ElseIf TableName = "ERDISABILITY" Then
            GetTableName = "WRDISABILITY"
            Exit Function

        ElseIf TableName = "ERHOLIDAY" Then
            GetTableName = "WRHOLIDAY"
            Exit Function

        ElseIf TableName = "ERJOB" Then
            GetTableName = "WRJOB"
            Exit Function

        ElseIf TableName = "ERPAYACCOUNT" Then
            GetTableName = "WRPAYACCOUNT"
            Exit Function

        ElseIf TableName = "ERPERSON" Then
            GetTableName = "WRPERSON"
            Exit Function

        ElseIf TableName = "ERPERSONDISABILITY" Then
            GetTableName = "WRPERSONDISABILITY"
            Exit Function

        ElseIf TableName = "ERPERSONVACATION" Then
            GetTableName = "WRPERSONVACATION"
            Exit Function

        ElseIf TableName = "ERPERSONVBALANCE" Then
            GetTableName = "WRPERSONVBALANCE"
            Exit Function

        ElseIf TableName = "GDDPurchase" Then
            GetTableName = "GDDraft"
            Exit Function

        ElseIf TableName = "SDExpenseD" Then
            GetTableName = "SDConsignmD"
            Exit Function

        ElseIf TableName = "WRPosition" Then
            GetTableName = "ERPosition"
            Exit Function

        ElseIf TableName = "WRDivision" Then
            GetTableName = "ERDivision"
            Exit Function

        Else
            GetTableName = TableName
            Exit Function

        End If
    End Function

    ''' <summary>
    ''' Returns the foreign-key field that links rows to their header. Unmapped names give "ID" plus
    ''' the upper-cased name, so "pdorder" becomes "IDPDORDER".
    ''' </summary>
    Public Function GetIDFieldName(ByVal DocName As String) As String
        Dim Tmps As String

        Tmps = ""
        Tmps = UCase(Trim(DocName))

        Select Case Tmps
            Case "SDCONSIGNMD", "PDRECEIPTD", "DDMOVEMENT", _
                    "DDCOSTINVD", "SDEXPENSED", "DDPRODUCTION"
                GetIDFieldName = "IDGDocument"
            Case "CADOCUMENT", "CDAMORTIZING", "CDCONSUMPTION", _
                    "CDMOVEMENT", "CDREBUILDING", "CDRECEIPTS"
                GetIDFieldName = "IDCADocument"
            Case "DDOrder"
                GetIDFieldName = "IDPDOrder"
            Case "WDocument", "WDAccount", "WDHoldback", "WDPayout"
                GetIDFieldName = "IDWDocument"
            Case "GDDPurchase"
                GetIDFieldName = "IDGDDraft"
            Case Else
                GetIDFieldName = "ID" & Tmps
        End Select
    End Function

    ''' <summary>
    ''' Returns the subsystem name for a document, or an empty string for any name not listed.
    ''' </summary>
    Public Function GetSysName(ByVal DocName As String) As String

        Dim Tmps As String

        Tmps = ""
        Tmps = UCase(Trim(DocName))
        GetSysName = ""

        Select Case Tmps
            Case "SDORDER", "SDINVOICE"
                GetSysName = "SALES"
            Case "PDORDER", "PDINVOICE"
                GetSysName = "PURCHASE"
            Case "VDVOUCHER"
                GetSysName = "BANK"
            Case "BDBOOKINGO"
                GetSysName = "BOOKINGORDER"
            Case "SDCONSIGNMD", "PDRECEIPTD", "DDMOVEMENT", "DDCOSTINVD", "SDEXPENSED", "DDPRODUCTION", "DDOrder"
                GetSysName = "STORE"
            Case "CADOCUMENT", "CDAMORTIZING", "CDCONSUMPTION", _
                    "CDMOVEMENT", "CDREBUILDING", "CDRECEIPTS"
                GetSysName = "CAPITALASSETS"
            Case "WDocument", "WDAccount", "WDHoldback", "WDPayout"
                GetSysName = "WAGES"
            Case "GDDPurchase"
                GetSysName = "PURCHASE"
        End Select

    End Function
#End Region

#Region "Fucntions for Balances"

    ''' <summary>
    ''' Returns the latest DocDate in table BalanceName that falls strictly before DocDate. The
    ''' table name is placed directly into the SQL. The result is Nothing when no row comes back and
    ''' 0 when an error occurs.
    ''' </summary>
    Public Function GetBalanceDate(ByRef mSAFConnect As ISAFConnect, ByVal DocDate As Date, ByVal BalanceName As String)
        ' Get balance Date 
        On Error GoTo GetBalanceDateerr

        Dim RetVal
        Dim tObject As ISAFObject

        RetVal = Nothing

        tObject = mSAFConnect.Parent.InitObject("SELECT MAX(DocDate) AS DDate FROM " & BalanceName & " WHERE DocDate<" & _
            SQLDate(DocDate, False, False), "", "", "", SAFRecordSetType.rsReadOnly)

        With tObject
            If Not .EOF Then
                RetVal = .Field("DDate")
            End If
        End With

        tObject = Nothing
        GetBalanceDate = RetVal
        Exit Function

GetBalanceDateerr:
        GetBalanceDate = 0
    End Function
#End Region

#Region "penalty and vacation days calculation"

    ''' <summary>
    ''' When PromptDate and PenaltyPercent are both set and payment is late, the penalty is the days
    ''' late times PenaltyPercent of Amount per day. For example, 1000 at 5% paid 3 days late gives
    ''' 3 × 50 = 150.
    ''' </summary>
    Public Function ComputePenalty(ByVal Amount As Double, ByVal pDate As Date, Optional ByVal PromptDate As Date = #12:00:00 AM#, _
            Optional ByVal PenaltyPercent As Double = 0, _
            Optional ByVal IDGDPrompDate As Integer = 0, Optional ByRef mSAFConnect As ISAFConnect = Nothing) As Double

        'Computethe penalty for prompt payment
        On Error GoTo ComputePenaltyerr

        Dim mObject As ISAFObject

        ' A zero amount or an unset pDate jumps to cleanup, so the result stays at its default of
        ' 0.
        If (Amount = 0) Or (pDate.ToOADate() = 0) Then
            GoTo ComputePenaltyerr
        End If

        If (IDGDPrompDate <> 0) And (Not mSAFConnect Is Nothing) Then
            mObject = mSAFConnect.Parent.InitObject("SELECT * FROM GRTermPayment WHERE ID=" & _
                CStr(IDGDPrompDate), "", "", "", SAFRecordSetType.rsReadOnly)

            If Not mObject.EOF Then

            End If
        ElseIf (PromptDate.ToOADate() <> 0) AndAlso (PenaltyPercent <> 0) Then
            If pDate > PromptDate Then
                ComputePenalty = DateDiff(DateInterval.Day, PromptDate, pDate) * (Amount * PenaltyPercent / 100)
            Else
                ComputePenalty = 0
            End If
        End If

' Normal completion also falls through to this label, so the record set is released on every path.
ComputePenaltyerr:
        On Error Resume Next
        mObject = Nothing
    End Function

    ''' <summary>
    ''' Counts Monday-to-Friday days from Date1 to Date2, both included. Each whole week adds 5, and
    ''' only the remaining 0 to 6 days are checked one at a time. For example, Monday the 1st to
    ''' Wednesday the 10th counts one week (5) plus Monday to Wednesday (3), which gives 8.
    ''' </summary>
    Public Function ComputeWDays(ByVal Date1 As Date, ByVal Date2 As Date) As Integer
        On Error GoTo ComputeWDayserr

        Dim [WEnd] As Integer
        Dim i As Date
        Dim RetVal As Integer

        [WEnd] = CInt((CLng(Date2.ToOADate) - CLng(Date1.ToOADate)) \ 7)

        i = Date.FromOADate(CLng(Date1.ToOADate) + ([WEnd] * 7))

        RetVal = [WEnd] * 5

        While i <= Date2
            ' With Monday as the first day of the week, Saturday is 6 and Sunday is 7, so values
            ' below 6 are weekdays.
            If Weekday(i, FirstDayOfWeek.Monday) < 6 Then
                RetVal += 1
            End If
            i = Date.FromOADate(i.ToOADate + 1)
        End While

        ComputeWDays = RetVal
        Exit Function

' Errors return 0. If Date2 is before Date1 by less than a week, the loop never runs and the
' result is also 0.
ComputeWDayserr:

    End Function
#End Region

    ''' <summary>
    ''' Looks up the current user's employee ID in SAFUser by the connection's UserID, and returns 0
    ''' when no row is found.
    ''' </summary>
    Public Function GetEmployeeID(ByRef mSAFConnect As ISAFConnect) As Integer
        Dim TmpObj As ISAFObject

        GetEmployeeID = 0

        TmpObj = mSAFConnect.Parent.InitObject("SELECT IDEREmployee FROM SAFUser WHERE ID=" & CStr(mSAFConnect.UserID), "", "", "", SAFRecordSetType.rsReadOnly)

        With TmpObj
            If Not .EOF Then
                GetEmployeeID = .Field("IDEREmployee")
            End If
        End With

        TmpObj = Nothing

    End Function
End Module
