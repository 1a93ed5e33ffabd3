' Provides module-wide helpers for moving bytes or UTF-8 text between memory and files, running
' SQL with errors turned into a False result, checking a category for clashes, reading a bank
' balance, and closing accounting periods. ClosePeriod drives the close. Called with SystemName
' "Booking", it calls itself for each subsystem whose DateFixed option is behind the close date,
' then certifies bookings and moves the Booking date. Each subsystem call certifies its
' uncertified GDocument rows before the close date, moves its own DateFixed and recomputes
' balances. The shared Params object carries the connection, the close date and the AutoCertify
' state between these calls, so a Yes given once is seen by later calls. Option Compare Text makes
' every string comparison here case-insensitive, including system names and AutoCertify values.
Option Compare Text

Imports System.IO
Imports System.Text
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET


Partial Public Module SAFServFunctions
    
#Region "Public Functions"


    ''' <summary>
    ''' Chooses how Bin2File and File2Bin treat data: sBinary works on Byte() arrays, and sString
    ''' works on text written as UTF-8.
    ''' </summary>
    Public Enum ReadMode
        sBinary
        ' "Binary"
        sString 'Read as "UTF-8 String"
    End Enum

    ''' <summary>
    ''' Writes pBinData to pFileName, replacing any existing file, and returns True only when the
    ''' write finished. Any error jumps to ErrorHandler and leaves the default False; examples are
    ''' pBinData not being a Byte() in binary mode, or a path that cannot be written. An unknown
    ''' ReadMode writes nothing and returns False.
    ''' </summary>
    Public Function Bin2File(ByVal pFileName As String, ByVal pBinData As Object, Optional ByVal ReadMode As SAFServFunctions.ReadMode = SAFServFunctions.ReadMode.sBinary) As Boolean
        On Error GoTo ErrorHandler
        If ReadMode = SAFServFunctions.ReadMode.sBinary Then
            Dim BinData() As Byte = CType(pBinData, Byte())
            File.WriteAllBytes(pFileName, BinData)
            Bin2File = True
        ElseIf ReadMode = SAFServFunctions.ReadMode.sString Then
            ' Append is False, so the file is overwritten. Encoding.UTF8 writes a byte order mark,
            ' which File2Bin's sString mode detects when reading the file back.
            Dim Writer As New StreamWriter(pFileName, False, Encoding.UTF8)
            ' This uses the Object overload, so a value that is not a string is written as its
            ' ToString text.
            Writer.Write(pBinData)
            Writer.Close()
            Bin2File = True
        End If
ErrorHandler:
    End Function

    ''' <summary>
    ''' Reads the whole file and returns a Byte() in binary mode or a String in sString mode. Any
    ''' error, such as a missing file, returns Nothing, and so does an unknown ReadMode.
    ''' </summary>
    Public Function File2Bin(ByVal pFileName As String, Optional ByVal ReadMode As SAFServFunctions.ReadMode = SAFServFunctions.ReadMode.sBinary) As Object
        On Error GoTo ErrorHandler
        If ReadMode = SAFServFunctions.ReadMode.sBinary Then
            Dim BinData() As Byte
            Dim Stream As FileStream = File.OpenRead(pFileName)
            ' The array is sized from the stream length, so a 10-byte file gives indexes 0 to 9.
            ' For files larger than Integer.MaxValue bytes, CInt overflows, which raises an error
            ' and returns Nothing.
            ReDim BinData(CInt(Stream.Length) - 1)
            Stream.Read(BinData, 0, CInt(Stream.Length))
            Stream.Close()
            File2Bin = BinData
        ElseIf ReadMode = SAFServFunctions.ReadMode.sString Then
            ' detectEncodingFromByteOrderMarks is True, so text written by Bin2File is read as
            ' UTF-8 from its byte order mark. Files without a mark fall back to Encoding.Default.
            Dim Reader As New StreamReader(pFileName, Encoding.Default, True)
            File2Bin = Reader.ReadToEnd()
            Reader.Close()
        End If
ErrorHandler:
    End Function

    ''' <summary>
    ''' Returns True when record ID has no other category link whose Category text equals that of
    ''' category CatID; blank Category values never count as a clash. With TableName "Item", the
    ''' query joins ItemCat twice with ItemCatRel on REL.IDItem and REL.IDItemCat, and it skips the
    ''' ID-to-CatID link itself. Query errors are not caught and reach the caller.
    ''' </summary>
    Public Function CheckCategory(ByRef mSAFConnect As ISAFConnect, ByVal TableName As String, ByVal ID As Integer, ByVal CatID As Integer) As Boolean
        Dim retval As Boolean = False
        Dim rst As ISAFObject

        ' TableName is pasted into the SQL, so it may hold only letters, digits or underscores.
        ' Nothing is tested as an empty string, and any other input returns False without
        ' querying.
        If Not System.Text.RegularExpressions.Regex.IsMatch(If(TableName, ""), "^\w*$") Then Return False
        rst = mSAFConnect.Parent.InitObject("SELECT REL.ID FROM " & TableName & "Cat C, " & TableName & "Cat CNew, " & TableName & "CatRel REL WHERE REL.ID" & TableName & "=" & ID & " AND C.ID=REL.ID" & TableName & "Cat AND CNew.ID=" & CatID & " AND CNew.Category=C.Category AND CNew.Category<>'' AND NOT(REL.ID" & TableName & "=" & ID & " AND REL.ID" & TableName & "Cat=" & CatID & ")", "", "", "", SAFRecordSetType.safStatic)
        ' No rows means nothing clashes, so the result is True.
        If rst.EOF Then retval = True
        rst = Nothing
        Return retval
    End Function

    ''' <summary>
    ''' Runs SQLString through ExecuteSQL and returns True on success. A blank or whitespace-only
    ''' string returns False without running, and any execution error is swallowed into False. Both
    ''' branches pass the caller's Options value on.
    ''' </summary>
    Public Function SQLDelete(ByRef mSAFConnect As ISAFConnect, ByVal SQLString As String, Optional ByVal Options As SQLExecuteEnum = SQLExecuteEnum.safExecuteNormal) As Boolean
        On Error GoTo ErrorHandler
        If Trim(SQLString) = "" Then Exit Function
        If Options = SQLExecuteEnum.safExecuteNormal Then
            mSAFConnect.ExecuteSQL(SQLString, SQLExecuteEnum.safExecuteNormal)
        Else
            mSAFConnect.ExecuteSQL(SQLString, Options)
        End If
        SQLDelete = True
        Exit Function
ErrorHandler:
    End Function

    ''' <summary>
    ''' Follows the same steps as SQLDelete: blank input or an execution error gives False, and
    ''' success gives True.
    ''' </summary>
    Public Function SQLUpdate(ByRef mSAFConnect As ISAFConnect, ByVal SQLString As String, Optional ByVal Options As SQLExecuteEnum = SQLExecuteEnum.safExecuteNormal, Optional ByVal IDField As String = "ID", Optional ByVal UpdateCount As Integer = 50000) As Boolean
        On Error GoTo ErrorHandler
        If Trim(SQLString) = "" Then Exit Function
        If Options = SQLExecuteEnum.safExecuteNormal Then
            mSAFConnect.ExecuteSQL(SQLString, SQLExecuteEnum.safExecuteNormal)
        Else
            mSAFConnect.ExecuteSQL(SQLString, Options)
        End If
        SQLUpdate = True
        Exit Function
ErrorHandler:
    End Function

    ''' <summary>
    ''' Asks the GetBalance action of a VBalanceBank object for one bank account's balance on
    ''' DocDate. The result comes back in the Balance entry of the same params object. When
    ''' GetBalance reports failure the function returns 0, and errors are not caught.
    ''' </summary>
    Public Function CountBankBalance(ByVal mSAFConnect As ISAFConnect, ByVal IDGRBankAccount As Integer, ByVal DocDate As Date) As Decimal
        Dim retval As Decimal = 0
        Dim BalanceParams As ISAFParams
        Dim rst As ISAFObject

        rst = mSAFConnect.Parent.NewObject("VBalanceBank")
        BalanceParams = mSAFConnect.Parent.newISAFParams
        BalanceParams.ParamsValue("Date") = DocDate
        BalanceParams.ParamsValue("IDGRBankAccount") = IDGRBankAccount
        If CBool(rst.Execute("GetBalance", BalanceParams, 0)) Then
            retval = CDec(BalanceParams.ParamsValue("Balance"))
        End If
        Return retval
    End Function

#End Region

#Region "Private helper functions"
    ''' <summary>
    ''' Closes the period up to Params CloseDate for the system named in SystemName, returning True
    ''' on success or when nothing needs doing. Params must hold SAFConnect, SystemName and
    ''' CloseDate. AutoCertify is optional: "Yes" certifies without asking, and "Ask" asks once and
    ''' then records "Yes".
    ''' </summary>
    Private Function ClosePeriod(ByRef Params As ISAFParams) As Boolean
        Dim mAuto As Boolean
        Dim mAskAutoCertify As Boolean
        Dim AutoCertText As String
        Dim rst, rst2 As ISAFObject
        Dim mSAFConnect As ISAFConnect
        Dim dateC As Integer
        Dim CurSystem As String
        Dim SystemStr As safStrings
        Dim BalanceParams As ISAFParams

        If Not mStringsLoaded Then LoadSAFStrings()

        ' False is set before the error handler is armed, so every early Exit Function and every
        ' error returns False unless a branch has set True.
        ClosePeriod = False
        On Error GoTo SystemError
        mSAFConnect = Params.ParamsValue("SAFConnect")
        ' Sets the module-level SAFLang from the connection on every call, recursive ones
        ' included.
        SAFLang = CType(mSAFConnect.Attributes(ISAFConnectAttributeEnum.safConnectLang), SAFLanguageEnum)

        CurSystem = Params.ParamsValue("SystemName")
        If Params.Exists("AutoCertify") Then
            ' Under Option Compare Text, "ask" or "YES" match as well. Any other value leaves both
            ' flags False, so the user is asked separately for each system.
            If CStr(Params.ParamsValue("AutoCertify")) = "Ask" Then mAskAutoCertify = True
            If CStr(Params.ParamsValue("AutoCertify")) = "Yes" Then mAuto = True
        End If
        AutoCertText = ""
        ' A subsystem is skipped when Booking is already fixed past the close date. With Booking
        ' fixed at day 45010 and a close date of day 45000, the call returns True without
        ' certifying or moving anything.
        If CurSystem <> "Booking" Then
            dateC = mSAFConnect.GetOption(0, "DateFixed", "Booking", 0, False)
            If dateC > CDate(Params.ParamsValue("CloseDate")).ToOADate Then
                ClosePeriod = True : Exit Function
            End If
        End If

        If CurSystem = "Booking" Then

            ' SystemName is rewritten before each recursive call and is not restored afterwards.
            ' The caller's Params therefore ends up holding "Store" or the last subsystem name
            ' set.
            Params.ParamsValue("SystemName") = "Store"
            ' Unless AutoCertify is already "Yes", Ask mode is set: the first subsystem that
            ' certifies sets AutoCertify to "Yes", so later subsystems and the Booking step do not
            ' prompt again.
            If Not mAuto Then Params.ParamsValue("AutoCertify") = "Ask"
            'Store
            dateC = mSAFConnect.GetOption(0, "DateFixed", "Store", 0, False)
            ' Each subsystem is closed only when its own DateFixed is strictly before the close
            ' date; an equal date counts as already closed. A False from any recursive call stops
            ' the Booking close with False, leaving earlier subsystems closed and the Booking date
            ' unchanged.
            If dateC < CDate(Params.ParamsValue("CloseDate")).ToOADate Then
                If Not ClosePeriod(Params) Then Exit Function
            End If
            'Bank
            dateC = mSAFConnect.GetOption(0, "DateFixed", "Bank", 0, False)
            If dateC < CDate(Params.ParamsValue("CloseDate")).ToOADate Then
                Params.ParamsValue("SystemName") = "Bank"
                If Not ClosePeriod(Params) Then Exit Function
            End If
            'Purchase
            dateC = mSAFConnect.GetOption(0, "DateFixed", "Purchase", 0, False)
            If dateC < CDate(Params.ParamsValue("CloseDate")).ToOADate Then
                Params.ParamsValue("SystemName") = "Purchase"
                If Not ClosePeriod(Params) Then Exit Function
            End If
            'Sales
            dateC = mSAFConnect.GetOption(0, "DateFixed", "Sales", 0, False)
            If dateC < CDate(Params.ParamsValue("CloseDate")).ToOADate Then
                Params.ParamsValue("SystemName") = "Sales"
                If Not ClosePeriod(Params) Then Exit Function
            End If
            'CA
            dateC = mSAFConnect.GetOption(0, "DateFixed", "CapitalAssets", 0, False)
            If dateC < CDate(Params.ParamsValue("CloseDate")).ToOADate Then
                Params.ParamsValue("SystemName") = "CapitalAssets"
                If Not ClosePeriod(Params) Then Exit Function
            End If
            'BookingOrder
            dateC = mSAFConnect.GetOption(0, "DateFixed", "BookingOrder", 0, False)
            If dateC < CDate(Params.ParamsValue("CloseDate")).ToOADate Then
                Params.ParamsValue("SystemName") = "BookingOrder"
                If Not ClosePeriod(Params) Then Exit Function
            End If
            'Wages
            dateC = mSAFConnect.GetOption(0, "DateFixed", "Wages", 0, False)
            If dateC < CDate(Params.ParamsValue("CloseDate")).ToOADate Then
                Params.ParamsValue("SystemName") = "Wages"
                If Not ClosePeriod(Params) Then Exit Function
            End If
            ' A recursive call in Ask mode may have changed AutoCertify to "Yes", so it is read
            ' again before deciding whether to prompt about bookings.
            If CStr(Params.ParamsValue("AutoCertify")) = "Yes" Then mAuto = True
            SystemStr = safStrings.str_systemAccounting
            ' Counts uncertified BBooking rows dated strictly before the close date; rows dated on
            ' the close date itself are not included.
            rst = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM BBooking WHERE IsCertified=0 AND DealDate<" & SQLDate(Params.ParamsValue("CloseDate"), False, False), "", "", "", SAFRecordSetType.safStatic)

            If CInt(rst.Field("C")) > 0 Then
                If Not mAuto Then
                    ' Any answer other than Yes stops the close with False, and the subsystems
                    ' closed above stay closed.
                    If CallBack.MsgBox(77, SStr(safStrings.str_askCertifyBookings, SStr(SystemStr), CStr(Params.ParamsValue("CloseDate"))), SAFMsgBoxStyle.vbYesNo Or SAFMsgBoxStyle.vbQuestion Or SAFMsgBoxStyle.vbApplicationModal, "", "", 0) <> SAFMsgBoxResult.vbYes Then
                        Exit Function
                    End If
                End If
                ' Certification uses the same condition as the count above.
                mSAFConnect.ExecuteSQL("UPDATE BBooking SET IsCertified=1 WHERE IsCertified=0 AND DealDate<" & SQLDate(Params.ParamsValue("CloseDate"), False, False), SQLExecuteEnum.safExecuteFastForward)

                CallBack.Notify(77, enuSAFNotifies.safNotifyProgressDone, "", Nothing)
            Else
                'no need to certify, go on
            End If
            rst = Nothing
            ' The Booking DateFixed moves to the close date only after every subsystem and the
            ' booking certification have succeeded.
            mSAFConnect.SetOption(0, "DateFixed", "Booking", CDate(Params.ParamsValue("CloseDate")).ToOADate, False)
            ClosePeriod = True
            Exit Function
        End If

        If CurSystem = "BookingOrder" Then
            ' AutoCertText is a RefType filter appended to each GDocument query below, limiting
            ' counting and certification to this system's document types. A system name not listed
            ' here returns False.
            AutoCertText = "RefType = 'BDBookingO'"
            SystemStr = safStrings.str_systemAccounting
        ElseIf CurSystem = "Store" Then
            AutoCertText = "RefType In ('DDCostInvD', 'DDMovement', 'PDReceiptD', 'SDConsignmD')"
            SystemStr = safStrings.str_systemStore
        ElseIf CurSystem = "Bank" Then
            AutoCertText = "RefType = 'VDVoucher'"
            SystemStr = safStrings.str_systemBank
        ElseIf CurSystem = "CapitalAssets" Then
            AutoCertText = "RefType = 'CADocument'"
            SystemStr = safStrings.str_systemCA
        ElseIf CurSystem = "Purchase" Then
            AutoCertText = "RefType In ('PDOrder','PDInvoice','GDDraft')"
            SystemStr = safStrings.str_systemPurchase
        ElseIf CurSystem = "Sales" Then
            AutoCertText = "RefType In ('SDInvoice','SDOrder','GUDocument')"
            SystemStr = safStrings.str_systemSales
        ElseIf CurSystem = "Wages" Then
            AutoCertText = "RefType In ('WDocument')"
            SystemStr = safStrings.str_systemWages
        Else
            Exit Function
        End If

        rst = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM GDocument WHERE IsCertified=0 AND DealDate < " & SQLDate(Params.ParamsValue("CloseDate"), False, False) & " AND " & AutoCertText, "", "", "", SAFRecordSetType.safStatic)
        If CInt(rst.Field("C")) > 0 Then
            ' Uncertified documents with a non-empty DealState block the close. A warning is
            ' shown, and the function returns False before anything is certified or any date
            ' moves.
            rst2 = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM GDocument WHERE IsCertified=0 AND DealState<>'' AND DealDate < " & SQLDate(Params.ParamsValue("CloseDate"), False, False) & " AND " & AutoCertText, "", "", "", SAFRecordSetType.safStatic)
            If CInt(rst2.Field("C")) > 0 Then
                CallBack.MsgBox(77, SStr(safStrings.str_askExistsReserved), SAFMsgBoxStyle.vbApplicationModal Or SAFMsgBoxStyle.vbExclamation, "", "", 0)
                Exit Function
            End If
            If Not mAuto Then
                ' In Ask mode the prompt is built with an empty string where the system name would
                ' go. A No answer returns False with nothing certified and DateFixed unchanged.
                If CallBack.MsgBox(77, SStr(safStrings.str_askCertifyDocs, If(mAskAutoCertify, "", SStr(SystemStr)), CStr(Params.ParamsValue("CloseDate"))), SAFMsgBoxStyle.vbYesNo Or SAFMsgBoxStyle.vbQuestion Or SAFMsgBoxStyle.vbApplicationModal, "", "", 0) <> SAFMsgBoxResult.vbYes Then
                    Exit Function
                End If
            End If
            CallBack.Notify(77, enuSAFNotifies.safNotifyProgress, "", 4)
            mSAFConnect.ExecuteSQL("UPDATE GDocument SET IsCertified = 1 WHERE IsCertified=0 AND DealDate < " & SQLDate(Params.ParamsValue("CloseDate"), False, False) & " AND " & AutoCertText, SQLExecuteEnum.safExecuteNormal)
            CallBack.Notify(77, enuSAFNotifies.safNotifyProgressDone, "", Nothing)
            If mAskAutoCertify Then Params.ParamsValue("AutoCertify") = "Yes"
        Else
            CallBack.Notify(77, enuSAFNotifies.safNotifyProgress, "", 3)
        End If
        ' DateFixed is written before balances are computed. An error in a balance computation
        ' therefore returns False with the new date already stored.
        mSAFConnect.SetOption(0, "DateFixed", Params.ParamsValue("SystemName"), CDate(Params.ParamsValue("CloseDate")).ToOADate, False)

        BalanceParams = mSAFConnect.Parent.newISAFParams
        ' The balance objects receive the CallBack and the close date through this separate params
        ' object, not through Params.
        BalanceParams.ParamsValue("CallBack") = CallBack
        BalanceParams.ParamsValue("Date") = Params.ParamsValue("CloseDate")
        'BALANCES
        'AUTOMATIC COMPUTE

        CurSystem = Params.ParamsValue("SystemName")
        ' Store and Bank recompute their balances at the close date. Every branch sends two
        ' progress-done notifications and one more follows after the branch, so each system sends
        ' three in total here.
        If CurSystem = "Store" Then
            rst = mSAFConnect.Parent.NewObject("DBalanceStore")
            rst.Execute("ComputeBalance", BalanceParams, 0)
            CallBack.Notify(77, enuSAFNotifies.safNotifyProgressDone, "", Nothing)
            CallBack.Notify(77, enuSAFNotifies.safNotifyProgressDone, "", Nothing)
        ElseIf CurSystem = "Bank" Then
            rst = mSAFConnect.Parent.NewObject("VBalanceBank")
            rst.Execute("ComputeBalance", BalanceParams, 0)
            CallBack.Notify(77, enuSAFNotifies.safNotifyProgressDone, "", Nothing)
            rst = mSAFConnect.Parent.NewObject("VBalanceCash")
            ' Date is set again, so whatever the bank computation left in the shared BalanceParams
            ' does not reach the cash computation.
            BalanceParams.ParamsValue("Date") = Params.ParamsValue("CloseDate")
            rst.Execute("ComputeBalance", BalanceParams, 0)
            CallBack.Notify(77, enuSAFNotifies.safNotifyProgressDone, "", Nothing)
        Else
            CallBack.Notify(77, enuSAFNotifies.safNotifyProgressDone, "", Nothing)
            CallBack.Notify(77, enuSAFNotifies.safNotifyProgressDone, "", Nothing)
        End If

        CallBack.Notify(77, enuSAFNotifies.safNotifyProgressDone, "", Nothing)
        ClosePeriod = True
        Exit Function
' Any runtime error lands here and returns False, as set at the start. Recursive calls have their
' own handler, so their errors reach the Booking path only as a False result.
SystemError:

        Exit Function
    End Function

#End Region
End Module
