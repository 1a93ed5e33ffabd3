' Holds server-side helpers for the SAF program: a three-language message table, a temporary
' working folder kept per process, and routines that build and run SQL UPDATE statements over the
' fields of SAF objects. SStr reads strArray, which LoadSAFStrings must fill first, and picks the
' column by SAFLang. GetSAFTempPath and ClearSAFTempPath share the cached _SAFTempPath. Execute
' keeps the caller's callback in a module field only for the length of one dispatched call. With
' Option Compare Text, every string comparison here ignores case, so tests such as "Ref" or "IDs"
' still match the upper-cased field names.
Option Compare Text
Imports System.IO
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.ServFunctions.SAFServFunctions.safStrings

Partial Public Module SAFServFunctions
    Public Const Date0 As Date = #1/1/1900#

    ''' <summary>
    ''' Set by Execute from the "CallBack" parameter and reset to Nothing when the call ends, so
    ''' nested or concurrent calls all see the same single field.
    ''' </summary>
    Private CallBack As ISAFCallback

    ''' <summary>
    ''' Chooses the column SStr reads; a value outside the English to Russian range makes SStr use
    ''' English.
    ''' </summary>
    Public SAFLang As SAFLanguageEnum

    ''' <summary>
    ''' Indexed as (string ID, language) and sized by LoadSAFStrings; it stays Nothing until that
    ''' runs.
    ''' </summary>
    Private strArray(,) As String
    Private mStringsLoaded As Boolean


    ''' <summary>
    ''' An empty Estonian or Russian text stores the English one instead, so each row has no empty
    ''' cell where English is set.
    ''' </summary>
    Private Sub Map_Str(sID As safStrings, s_Eng As String, s_Est As String, Optional s_Rus As String = "")
        strArray(sID, SAFLanguageEnum.SAFPRODENGLISH) = s_Eng
        strArray(sID, SAFLanguageEnum.SAFPRODESTONIAN) = If(Len(s_Est) > 0, s_Est, s_Eng)
        strArray(sID, SAFLanguageEnum.SAFPRODRUSSIAN) = If(Len(s_Rus) > 0, s_Rus, s_Eng)
    End Sub

    Private Sub LoadSAFStrings()
        ' ReDim discards any earlier contents, so calling this again rebuilds the table from the
        ' start.
        ReDim strArray(safStrings.str_Last, SAFLanguageEnum.SAFPRODRUSSIAN)

        Map_Str(safStrings.str_askCertifyDocs, "Some %s documents before %s are not certified. Certify?", "Osa %s dokumente enne %s ei ole kinnitatud. Kas kinnitada?")
        Map_Str(safStrings.str_askCertifyBookings, "Some %s bookings before %s are not certified. Certify?", "Osa %s konteeringuid enne %s ei ole kinnitatud. Kas kinnitada?")
        Map_Str(safStrings.str_askExistsReserved, "There are reserved documents in this period!", "Perioodis on reserveeringu dokumente!")

        Map_Str(safStrings.str_systemAccounting, "accountancy", "raamatupidamise")
        Map_Str(safStrings.str_systemStore, "store", "lao")
        Map_Str(safStrings.str_systemBank, "bank", "panga")
        Map_Str(safStrings.str_systemCA, "capital assets", "põhivara")
        Map_Str(safStrings.str_systemPurchase, "purchase", "ostu")
        Map_Str(safStrings.str_systemSales, "sales", "müügi")
        Map_Str(safStrings.str_systemWages, "wages", "palga")


        ' Add all strings for SAFServ functions
        mStringsLoaded = True
    End Sub

    ''' <summary>
    ''' Looks up the text for the current language and replaces each "%s" with the next parameter in
    ''' order. Example: str_askCertifyDocs with ("store", "X") splits into "Some ", " documents
    ''' before " and " are not certified. Certify?", giving "Some store documents before X are not
    ''' certified. Certify?". Unused placeholders drop out, and extra parameters are added after the
    ''' last piece.
    ''' </summary>
    Private Function SStr(sID As safStrings, ParamArray Params() As Object) As String
        Dim i, j As Integer
        Dim mStr = ""

        ' Valid IDs run from 1 to str_Last - 1. Any other ID gives an empty string.
        If sID > 0 And sID < safStrings.str_Last Then
            ' If the language is out of range or its cell is empty, mStr stays empty and the
            ' English text is used below.
            If SAFLang >= SAFLanguageEnum.SAFPRODENGLISH And SAFLang <= SAFLanguageEnum.SAFPRODRUSSIAN Then
                mStr = strArray(sID, SAFLang)
            End If
            If Len(mStr) = 0 Then
                mStr = strArray(sID, SAFLanguageEnum.SAFPRODENGLISH)
            End If

            ' With no parameters UBound is -1, so the text is returned with its "%s" markers
            ' untouched.
            If UBound(Params) >= 0 Then
                Dim strs() = Split(mStr, "%s", , CompareMethod.Text)
                mStr = ""

                ' The loop runs to the larger of the two upper bounds so that no text piece and no
                ' parameter is lost when the counts differ.
                j = UBound(Params)
                If UBound(strs) > j Then j = UBound(strs)

                For i = 0 To j
                    If i <= UBound(strs) Then
                        mStr = mStr & strs(i)
                    End If
                    If i <= UBound(Params) Then
                        mStr = mStr & CStr(Params(i))
                    End If
                Next
            End If
        Else
            mStr = ""
        End If

        SStr = mStr
    End Function

    Private _SAFTempPath As String = ""

    ''' <summary>
    ''' Creates the folder on the first call and caches it, so later calls return the same path
    ''' until ClearSAFTempPath resets the cache.
    ''' </summary>
    Public Function GetSAFTempPath() As String
        If (_SAFTempPath.Length = 0) Then
            ' The name joins the day's date with a random file name, for example
            ' "SAFTempPath_<dd_mm_yyyy>_<random>\", and ends with a separator so callers can add
            ' file names directly.
            _SAFTempPath = Path.GetTempPath + "SAFTempPath_" + Vb6Format(Now, "dd_mm_yyyy") + "_" + Path.GetRandomFileName + Path.DirectorySeparatorChar
            ' New random names are drawn until one does not exist yet, so the folder is not shared
            ' with an earlier run.
            While Directory.Exists(_SAFTempPath)
                _SAFTempPath = Path.GetTempPath + "SAFTempPath_" + Vb6Format(Now, "dd_mm_yyyy") + "_" + Path.GetRandomFileName + Path.DirectorySeparatorChar
            End While
            Directory.CreateDirectory(_SAFTempPath)
            ' If the folder still does not exist, the system temp folder is used instead;
            ' ClearSAFTempPath then leaves it in place.
            If Not Directory.Exists(_SAFTempPath) Then
                _SAFTempPath = Path.GetTempPath
            End If
        End If
        GetSAFTempPath = _SAFTempPath
    End Function

    ''' <summary>
    ''' Always returns True; an IOException from the recursive delete falls back to EmptyFolder,
    ''' which removes what it can.
    ''' </summary>
    Public Function ClearSAFTempPath() As Boolean
        Dim mErr As IOException
        If _SAFTempPath.Length > 0 Then
            ' The shared system temp folder, used as the fallback, is never deleted.
            If (_SAFTempPath <> Path.GetTempPath) Then
                Try
                    Directory.Delete(_SAFTempPath, True)
                Catch mErr
                    EmptyFolder(_SAFTempPath)
                End Try
            End If
            ' The next GetSAFTempPath creates a new folder.
            _SAFTempPath = ""
        End If
        Return True
    End Function


    ' Add function to safely try and delete a given directory
    ' if not possible -> remove all files and subdirectories

    Public Function EmptyFolder(ByVal pPath As String) As Boolean
        ' Returns True if any delete hit an IOException; other exception types are not caught and
        ' reach the caller.
        Dim lDirInfo As New DirectoryInfo(pPath)
        Dim lFileInfo As FileInfo
        Dim lSubDirInfo As DirectoryInfo
        Dim mErr As IOException
        Dim mRetVal = False ' Returns true, if there was an error

        For Each lFileInfo In lDirInfo.EnumerateFiles
            Try
                ' Read-only files would make Delete fail, so the flag is cleared first.
                lFileInfo.IsReadOnly = False
                lFileInfo.Delete()
                ' Polls every 10 ms until Refresh reports the file gone, so the directory is empty
                ' before the caller deletes it.
                While lFileInfo.Exists
                    System.Threading.Thread.Sleep(10)
                    lFileInfo.Refresh()
                End While
            Catch mErr
                mRetVal = True
            End Try
        Next

        For Each lSubDirInfo In lDirInfo.EnumerateDirectories
            Try
                ' The recursive result is ignored, but a subfolder that is still not empty makes
                ' Delete raise an IOException, which sets mRetVal here.
                EmptyFolder(lSubDirInfo.FullName)
                lSubDirInfo.Delete()
                While lSubDirInfo.Exists
                    System.Threading.Thread.Sleep(10)
                    lSubDirInfo.Refresh()
                End While
            Catch mErr
                mRetVal = True
            End Try
        Next
        Return mRetVal
    End Function

    ''' <summary>
    ''' Builds the bits from the lowest upward; for example 6 gives remainders 0, 1, 1, prepended to
    ''' form "110". Zero or a negative number gives "".
    ''' </summary>
    Public Function Dec2Bin(ByVal DecNum As Integer) As String
        On Error Resume Next

        Dec2Bin = ""
        Do While DecNum > 0
            Dec2Bin = CStr(DecNum Mod 2) & Dec2Bin
            DecNum = DecNum \ 2
        Loop
    End Function

    ''' <summary>
    ''' Runs the routine named by Name and returns its result; an unknown name, or an error under
    ''' Resume Next, leaves RetVal unset.
    ''' </summary>
    Public Function Execute(Name As String, ByRef Params As ISAFParams)
        Dim RetVal

        On Error Resume Next

        If Params.Exists("CallBack") Then
            CallBack = Params.ParamsValue("CallBack")
        End If

        Select Case Name
            Case "ClosePeriod"
                RetVal = ClosePeriod(Params)
        End Select

        ' Cleared on every path, because Resume Next lets execution reach this line even after an
        ' error.
        CallBack = Nothing
        Execute = RetVal
    End Function

    ''' <summary>
    ''' Only in report currency mode "REF" it swaps each "...Ref" column with its base column in one
    ''' UPDATE over the rows matching TableFilter. Returns False when SAFConn is Nothing or an error
    ''' occurs, and True otherwise, including when the mode is not "REF".
    ''' </summary>
    Public Function SwitchCurFields(ByRef SAFConn As ISAFConnect,
                                     TableName As String,
                                     ByRef pParams As ISAFParams,
                                     Optional ByVal TableFilter As String = "") As Boolean
        Dim i As Integer
        Dim fieldName As String = ""
        Dim OtherName As String = ""
        Dim SwitchedField As ISAFField
        Dim pFields As ISAFFields
        Dim pObj As ISAFObject
        Dim Command1 As String = ""
        Dim Command2 As String = ""

        If SAFConn Is Nothing Then Exit Function

        On Error GoTo ErrBack

        ' Switch currencies in table only if called from "REFERENCE" mode
        If CStr(pParams.ParamsValue("RptCurMode")) = "REF" Then
            ' The "L_" tables are opened through InitObject with the filter "0=1", which matches
            ' no rows, so only the field list is read.
            If Left(TableName, 2) = "L_" Then
                pObj = SAFConn.Parent.InitObject(TableName, "", "0=1", , 4) ' Create recordset object of given table name
            Else
                pObj = SAFConn.Parent.NewObject(TableName) ' Create empty object of given table name
            End If
            With pObj
                pFields = .Fields

                If Left(TableName, 2) <> "L_" Then
                    .Execute("FillIndexInfo")
                End If

                For Each SwitchedField In pFields
                    fieldName = UCase(SwitchedField.Name)
                    OtherName = ""
                    ' ExchangeRateRef has a Ref suffix but is left unchanged.
                    If Right(fieldName, 3) = "Ref" And fieldName <> "ExchangeRateRef" Then
                        ' The partner "...Base" column is preferred; otherwise the name without
                        ' the suffix is used. For example AmountRef pairs with AmountBase if that
                        ' field exists, else with Amount.
                        If .Fields.Exists(Left(fieldName, Len(fieldName) - 3) + "Base") Then
                            OtherName = Left(fieldName, Len(fieldName) - 3) + "Base"
                        ElseIf .Fields.Exists(Left(fieldName, Len(fieldName) - 3)) Then
                            OtherName = Left(fieldName, Len(fieldName) - 3)
                        End If

                        If OtherName <> "" Then
                            i = i + 1
                            ' On MS SQL, pairs from the 63rd onward go into a second statement, so
                            ' the first UPDATE holds at most 62 pairs.
                            If SAFConn.DBType = DBTypeEnum.DBTYPEMSSQL And i > 62 Then
                                Command2 = Command2 + ", " + OtherName + "=" + fieldName + ", " + fieldName + "=" + OtherName
                            Else
                                Command1 = Command1 + ", " + OtherName + "=" + fieldName + ", " + fieldName + "=" + OtherName
                            End If
                        End If
                    End If
                Next
            End With

            If Command1 <> "" Then
                ' "a=b, b=a" swaps the two columns only because the database evaluates each SET
                ' expression on the row's old values; Mid(...,3) removes the leading ", ".
                SAFConn.ExecuteSQL("UPDATE " + TableName + " SET " + Mid(Command1, 3) + If(TableFilter = "", "", " WHERE " + TableFilter), SQLExecuteEnum.SQL_EXEC_NO_STATISTICS)
            End If
            If Command2 <> "" Then
                SAFConn.ExecuteSQL("UPDATE " + TableName + " SET " + Mid(Command2, 3) + If(TableFilter = "", "", " WHERE " + TableFilter), SQLExecuteEnum.SQL_EXEC_NO_STATISTICS)
            End If
        End If

        SwitchCurFields = True

ErrBack:
        On Error Resume Next

        pFields = Nothing
    End Function

    ''' <summary>
    ''' Sets every "...Ref" column to its base column divided by the reference currency rate,
    ''' rounded to whole numbers. Returns True even when no reference currency is set or the rate is
    ''' zero, and False on error or when SAFConn is Nothing.
    ''' </summary>
    Public Function CalculateRefFields(ByRef SAFConn As ISAFConnect,
                                        TableName As String,
                                        Optional ByVal TableFilter As String = "") As Boolean
        Dim fieldName As String = ""
        Dim OtherName As String = ""
        Dim CalcField As ISAFField
        Dim pFields As ISAFFields
        Dim pObj As ISAFObject
        Dim i As Integer
        Dim mRate As Double, Command1 As String = ""

        If SAFConn Is Nothing Then Exit Function

        On Error GoTo ErrBack

        pObj = SAFConn.Parent.NewObject(TableName) ' Create empty object of given table name

        ' A zero option means no reference currency is configured, and nothing is changed.
        i = SAFConn.GetOption(0, "GRCurrency", "RefCurrency", 0)
        If i <> 0 Then
            mRate = CurRate(SAFConn, i, Today)
            ' The zero test keeps a rate of 0 out of the divisor in the SQL below.
            If mRate <> 0 Then
                With pObj
                    pFields = .Fields

                    For Each CalcField In pFields
                        fieldName = UCase(CalcField.Name)
                        OtherName = ""
                        If Right(fieldName, 3) = "Ref" And fieldName <> "ExchangeRateRef" Then
                            If .Fields.Exists(Left(fieldName, Len(fieldName) - 3)) Then
                                OtherName = Left(fieldName, Len(fieldName) - 3)
                                ' Example: Amount 1000 with a rate of 2 gives AmountRef =
                                ' round(1000/2,0) = 500. Unlike SwitchCurFields, a "...Base"
                                ' column is not looked for here.
                                Command1 = Command1 + ", " + fieldName + "=round(" + OtherName + "/" + SQLDouble(mRate) + ",0)"
                            End If
                        End If
                    Next
                End With

                If Command1 <> "" Then
                    SAFConn.ExecuteSQL("UPDATE " + TableName + " SET " + Mid(Command1, 3) + If(TableFilter = "", "", " WHERE " + TableFilter), SQLExecuteEnum.SQL_EXEC_NO_STATISTICS)
                End If
            End If
        End If

        CalculateRefFields = True

ErrBack:
        On Error Resume Next
        pFields = Nothing
    End Function

    ''' <summary>
    ''' Parses each comma-separated part as a Long and writes it back in invariant form, so " 12,
    ''' -3" becomes "12,-3". An empty or non-numeric part throws, so only numbers reach the IN list.
    ''' </summary>
    Private Function NumericIDList(ByVal pList As String) As String
        Dim mParts() As String = pList.Split(","c)
        For k As Integer = 0 To mParts.Length - 1
            mParts(k) = Long.Parse(Trim(mParts(k)), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Next
        Return String.Join(",", mParts)
    End Function

    ' Fill all "...Codes" fields of the given object with the codes of the objects
    ' listed in the corresponding "...IDs" fields
    Public Function FillCodes(ByRef ReportObj As ISAFObject) As Boolean
        Dim CompList As String = ""
        Dim fieldName As String = ""
        Dim SearchObj As ISAFObject
        Dim ToField As ISAFField
        Dim pFields As ISAFFields
        Dim hConn As ISAFConnect
        Dim DocType As String = ""
        Dim RegisterName As String = ""
        Dim CompName As String = ""
        Dim Command1 As String = ""
        Dim CodeFieldName As String = ""

        On Error GoTo ErrBack

        ' The object's SAF type is also the table name used in the final UPDATE, and the "BP"
        ' prefix decides whether the "...CUse" flags are written.
        DocType = ReportObj.SAFType
        hConn = ReportObj.SAFConnect

        With ReportObj
            pFields = .Fields
            For Each ToField In pFields
                fieldName = UCase(ToField.Name)
                ' Upper-casing does not affect these tests because comparison is case-insensitive.
                ' CatIDs fields are processed only for DPInventoryB, and DocIDs, GRDocTypeIDs and
                ' SeriesIDs are always skipped.
                If Right(fieldName, 3) = "IDs" And (Right(fieldName, 6) <> "CatIDs" Or (DocType = "DPInventoryB" And Right(fieldName, 6) = "CatIDs")) And fieldName <> "DocIDs" And fieldName <> "GRDocTypeIDs" And fieldName <> "SeriesIDs" Then
                    RegisterName = Left(fieldName, Len(fieldName) - 3)
                    CompList = Trim(CStr(.Field(fieldName)))
                    If fieldName = "AccountIDS" Then
                        CompName = "BRAccount"
                        RegisterName = Left(fieldName, Len(fieldName) - 3)
                    ElseIf fieldName = "WorkerIDs" Then
                        CompName = "EREmployee"
                        RegisterName = Left(fieldName, Len(fieldName) - 3)
                    ElseIf fieldName = "PartnerIDs" Or fieldName = "SellerIDs" Then
                        CompName = "GRCompany"
                        RegisterName = Left(fieldName, Len(fieldName) - 3)
                    ElseIf fieldName = "CRCAssetsIDs" Then
                        CompName = "CRCapitalAssets"
                        RegisterName = Left(fieldName, Len(fieldName) - 3)
                    ElseIf fieldName = "ArtCompanyIDs" Then
                        CompName = "GRArticle"
                        RegisterName = Left(fieldName, Len(fieldName) - 3)
                    ElseIf fieldName = "SenderStoreIDs" Then
                        CompName = "DRStore"
                        RegisterName = Left(fieldName, Len(fieldName) - 3)
                    ElseIf Mid(fieldName, 3, 8) = "Register" Then
                        CompName = Left(fieldName, Len(fieldName) - 3)
                        RegisterName = Mid(fieldName, 2, Len(fieldName) - 4)
                    ElseIf fieldName = "WRPDependentIDs" Then
                        CompName = "WRPersonDependent"
                        RegisterName = "PDependent"
                    ElseIf fieldName = "ExtraPAccountIDs" Or fieldName = "SocialPAccountIDs" Then
                        CompName = "WRPayAccount"
                        RegisterName = Left(fieldName, Len(fieldName) - 3)
                    Else
                        ' Default mapping: DRStoreIDs reads the table DRSTORE and targets
                        ' StoreCodes, dropping the two-letter prefix and the "IDs" suffix.
                        CompName = Left(fieldName, Len(fieldName) - 3)
                        RegisterName = Mid(fieldName, 3, Len(fieldName) - 5)
                    End If

                    ' Fields without a matching "...Codes" field are skipped, so no UPDATE names a
                    ' column the object lacks.
                    If Not ReportObj.Fields.Exists(RegisterName & "Codes") Then
                        Continue For
                    End If

                    ' An empty ID list clears the codes and, for "BP" types, sets CUse to 0.
                    If CompList = "" Then
                        If Left(DocType, 2) = "BP" Then
                            Command1 = Command1 + ", " + RegisterName + "CUse=0, " + RegisterName + "Codes=''"
                        Else
                            Command1 = Command1 + ", " + RegisterName + "Codes=''"
                        End If
                        Continue For
                    End If

                    ' An error here, including a bad ID list from NumericIDList, jumps to ErrBack,
                    ' so FillCodes returns False and no UPDATE runs.
                    SearchObj = hConn.Parent.InitObject("SELECT A.Code, " + If(CompName = "EREmployee", "A.SurName", "A.Name") + ", A.DXCode, '" + RegisterName + "' AS RegName FROM " + CompName + " A WHERE A.ID IN(" + NumericIDList(CompList) + ")", "", "", , SAFRecordSetType.SAFSTATSET)
                Else
                    Continue For
                End If

                ' When no rows are found, no assignment is added, and the stored codes for this
                ' field stay as they are.
                If Not SearchObj.EOF Then
                    If Left(DocType, 2) = "BP" Then
                        Command1 = Command1 + ", " + RegisterName + "CUse=1, " + RegisterName + "Codes=''"
                    Else
                        Command1 = Command1 + ", " + RegisterName + "Codes=''"
                    End If
                End If
                ' A per-user option picks which column of the query supplies the text: Code, Name
                ' (SurName for employees), DXCode or RegName.
                CodeFieldName = CStr(hConn.GetUserOption(hConn.UserID, "Reports", "FillParameters", "Code"))
                Do Until SearchObj.EOF
                    ' Drops the closing quote, adds ", " unless the value is still the empty '',
                    ' then appends the escaped code and the quote again. For codes A1 and B2 the
                    ' value goes from '' to 'A1' to 'A1, B2'.
                    Command1 = Left(Command1, Len(Command1) - 1) & If(Right(Command1, 2) = "''", "", ", ") & Replace(CStr(SearchObj.Field(CodeFieldName)), "'", "''") & "'"
                    SearchObj.NextRec()
                Loop
                SearchObj = Nothing
            Next
        End With

        If Command1 <> "" Then
            ' All fields are written in one UPDATE on the object's own row, selected by its ID.
            hConn.ExecuteSQL("UPDATE " + DocType + " SET " + Mid(Command1, 3) + " WHERE ID=" + CStr(ReportObj.Field("ID")), 0)
        End If

        ' Reached only when no error occurred; otherwise ErrBack leaves the result False.
        FillCodes = True

ErrBack:
        On Error Resume Next
    End Function
End Module
