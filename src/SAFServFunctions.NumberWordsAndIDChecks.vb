' Holds helpers of the SAFServFunctions module. They join a digit's word in English, Latvian,
' Lithuanian or, by default, Estonian with a suffix passed in, and run a letter replacement pass
' over Latvian and Lithuanian text. Two probes report whether a query runs on the connection, and
' one routine cleans up a record's ID fields. CheckIDFields zeroes single ID links that disagree
' with their linked field's ID. It also rewrites comma lists of IDs so they keep only IDs the
' target table returns, building its IN clause through SafeIDList. Option Compare Text makes each
' = test and string Select Case here case-insensitive, which CheckIDFields relies on because it
' upper-cases field names first.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Partial Public Module SAFServFunctions

    ''' <summary>
    ''' Returns the word for the digit iCntr in the language chosen by ConvLang, joined to the
    ''' suffix sText; any ConvLang other than ENG, LAT or LIT falls to the Estonian words. Suffixes
    ''' are matched after Trim, but the untrimmed sText is what gets appended. In some cases the
    ''' suffix is replaced by a fixed word, as with 1 and "teen" giving "eleven ". A value outside 0
    ''' to 9, or one with a fraction, matches no Case and returns an empty string.
    ''' </summary>
    Private Function IntegerAsText(iCntr As Decimal, sText As String, Optional ConvLang As String = "") As String
        Dim ptext As String = ""

        ' English stems change before "teen" and "ty": 5 with "ty" gives "fif" & "ty" = "fifty",
        ' while 5 with any other suffix keeps "five".
        If ConvLang = "ENG" Then
            Select Case iCntr
                Case 1
                    '1
                    If Trim(sText) = "teen" Then
                        '11
                        ptext = "eleven "
                    Else
                        ptext = "one" & sText
                    End If
                ' Twelve and twenty ignore the suffix and return a fixed word with a trailing
                ' space; every other suffix is appended to "two".
                Case 2
                    '2
                    If Trim(sText) = "teen" Then
                        '12
                        ptext = "twelve "
                    ElseIf Trim(sText) = "ty" Then
                        '20
                        ptext = "twenty "
                    Else
                        ptext = "two" & sText
                    End If
                Case 3
                    '3
                    If Trim(sText) = "teen" Or Trim(sText) = "ty" Then
                        '13,30
                        ptext = "thir" & sText
                    Else
                        ptext = "three" & sText
                    End If
                Case 4
                    '4
                    If Trim(sText) = "ty" Then
                        ' Only "ty" gets the fixed form "forty "; with "teen" the Else builds
                        ' "four" & "teen" = "fourteen".
                        ptext = "forty "
                    Else
                        ptext = "four" & sText
                    End If
                Case 5
                    '5
                    If Trim(sText) = "teen" Or Trim(sText) = "ty" Then
                        '15,50
                        ptext = "fif" & sText
                    Else
                        ptext = "five" & sText
                    End If
                Case 6
                    '6
                    ptext = "six" & sText
                Case 7
                    '7
                    ptext = "seven" & sText
                Case 8
                    '8
                    If Trim(sText) = "teen" Or Trim(sText) = "ty" Then
                        ' Eight drops its final t before "teen" and "ty", so "eigh" & "teen" gives
                        ' "eighteen" with a single t.
                        ptext = "eigh" & sText
                    Else
                        ptext = "eight" & sText
                    End If
                Case 9
                    '9
                    ptext = "nine" & sText
                Case 0
                    ' Digit 0 gives the word for ten plus the suffix, so an empty suffix returns
                    ' "ten".
                    ptext = "ten" & sText
            End Select
        ElseIf ConvLang = "LAT" Then
            ' Latvian stems lose their final vowel before "padsmit" and "desmit": for example, 4
            ' with "padsmit" gives "četr" & "padsmit" = "četrpadsmit". Digit 3 keeps "trīs" in all
            ' three branches.
            Select Case iCntr
                Case 1
                    ' For 1, "padsmit" joins the stem "vien", "desmit" is kept after a space, and
                    ' "simti" is replaced outright by "simts ".
                    If Trim(sText) = "padsmit" Then
                        ptext = "vien" & sText
                    ElseIf Trim(sText) = "desmit" Then
                        ptext = "viens " & sText
                    ElseIf Trim(sText) = "simti" Then
                        ptext = "simts "
                    Else
                        ptext = "viens" & sText
                    End If
                Case 2
                    If Trim(sText) = "padsmit" Then
                        ptext = "div" & sText
                    ElseIf Trim(sText) = "desmit" Then
                        ptext = "div" & sText
                    Else
                        ptext = "divi" & sText
                    End If
                Case 3
                    If Trim(sText) = "padsmit" Then
                        ptext = "trīs" & sText
                    ElseIf Trim(sText) = "desmit" Then
                        ptext = "trīs" & sText
                    Else
                        ptext = "trīs" & sText
                    End If
                Case 4
                    If Trim(sText) = "padsmit" Then
                        ptext = "četr" & sText
                    ElseIf Trim(sText) = "desmit" Then
                        ptext = "četr" & sText
                    Else
                        ptext = "četri" & sText
                    End If
                Case 5
                    If Trim(sText) = "padsmit" Then
                        ptext = "piec" & sText
                    ElseIf Trim(sText) = "desmit" Then
                        ptext = "piec" & sText
                    Else
                        ptext = "pieci" & sText
                    End If
                Case 6
                    If Trim(sText) = "padsmit" Then
                        ptext = "seš" & sText
                    ElseIf Trim(sText) = "desmit" Then
                        ptext = "seš" & sText
                    Else
                        ptext = "seši" & sText
                    End If
                Case 7
                    If Trim(sText) = "padsmit" Then
                        ptext = "septiņ" & sText
                    ElseIf Trim(sText) = "desmit" Then
                        ptext = "septiņ" & sText
                    Else
                        ptext = "septiņi" & sText
                    End If
                Case 8
                    If Trim(sText) = "padsmit" Then
                        ptext = "astoņ" & sText
                    ElseIf Trim(sText) = "desmit" Then
                        ptext = "astoņ" & sText
                    Else
                        ptext = "astoņi" & sText
                    End If
                Case 9
                    If Trim(sText) = "padsmit" Then
                        ptext = "deviņ" & sText
                    ElseIf Trim(sText) = "desmit" Then
                        ptext = "deviņ" & sText
                    Else
                        ptext = "deviņi" & sText
                    End If
                Case 0
                    ptext = "desmit" & sText
            End Select
        ElseIf ConvLang = "LIT" Then
            ' The Lithuanian branch keys on "olika", "dešimt" and "šimtai". With "olika", 2 and 3
            ' return fixed words with a trailing space, while the other digits append the suffix
            ' to a stem; for example, 4 with "dešimt" gives "keturias" & "dešimt". For every
            ' digit, the "šimtai" branch and the Else return the same text.
            Select Case iCntr
                Case 1
                    If Trim(sText) = "olika" Then
                        ptext = "vienu" & sText
                    ElseIf Trim(sText) = "dešimt" Then
                        ptext = "vienas " & sText
                    ElseIf Trim(sText) = "šimtai" Then
                        ptext = "vienas" & sText
                    Else
                        ptext = "vienas" & sText
                    End If
                Case 2
                    If Trim(sText) = "olika" Then
                        ptext = "dvylika "
                    ElseIf Trim(sText) = "dešimt" Then
                        ptext = "dvi" & sText
                    ElseIf Trim(sText) = "šimtai" Then
                        ptext = "du" & sText
                    Else
                        ptext = "du" & sText
                    End If
                Case 3
                    If Trim(sText) = "olika" Then
                        ptext = "trylika "
                    ElseIf Trim(sText) = "dešimt" Then
                        ptext = "tris" & sText
                    ElseIf Trim(sText) = "šimtai" Then
                        ptext = "trys" & sText
                    Else
                        ptext = "trys" & sText
                    End If
                Case 4
                    If Trim(sText) = "olika" Then
                        ptext = "keturi" & sText
                    ElseIf Trim(sText) = "dešimt" Then
                        ptext = "keturias" & sText
                    ElseIf Trim(sText) = "šimtai" Then
                        ptext = "keturi" & sText
                    Else
                        ptext = "keturi" & sText
                    End If
                Case 5
                    If Trim(sText) = "olika" Then
                        ptext = "penki" & sText
                    ElseIf Trim(sText) = "dešimt" Then
                        ptext = "penkias" & sText
                    ElseIf Trim(sText) = "šimtai" Then
                        ptext = "penki" & sText
                    Else
                        ptext = "penki" & sText
                    End If
                Case 6
                    If Trim(sText) = "olika" Then
                        ptext = "šeši" & sText
                    ElseIf Trim(sText) = "dešimt" Then
                        ptext = "šešias" & sText
                    ElseIf Trim(sText) = "šimtai" Then
                        ptext = "šeši" & sText
                    Else
                        ptext = "šeši" & sText
                    End If
                Case 7
                    If Trim(sText) = "olika" Then
                        ptext = "septyni" & sText
                    ElseIf Trim(sText) = "dešimt" Then
                        ptext = "septynias" & sText
                    ElseIf Trim(sText) = "šimtai" Then
                        ptext = "septyni" & sText
                    Else
                        ptext = "septyni" & sText
                    End If
                Case 8
                    If Trim(sText) = "olika" Then
                        ptext = "aštuoni" & sText
                    ElseIf Trim(sText) = "dešimt" Then
                        ptext = "aštuonias" & sText
                    ElseIf Trim(sText) = "šimtai" Then
                        ptext = "aštuoni" & sText
                    Else
                        ptext = "aštuoni" & sText
                    End If
                Case 9
                    If Trim(sText) = "olika" Then
                        ptext = "devyni" & sText
                    ElseIf Trim(sText) = "dešimt" Then
                        ptext = "devynias" & sText
                    ElseIf Trim(sText) = "šimtai" Then
                        ptext = "devyni" & sText
                    Else
                        ptext = "devyni" & sText
                    End If
                Case 0
                    ptext = "dešimt" & sText
            End Select
        Else
            ' Estonian words serve every other ConvLang value, including the empty default, with
            ' no stem changes; the suffix is always appended as passed.
            Select Case iCntr
                Case 1
                    'Estonian
                    ptext = "üks" & sText
                Case 2
                    ptext = "kaks" & sText
                Case 3
                    ptext = "kolm" & sText
                Case 4
                    ptext = "neli" & sText
                Case 5
                    ptext = "viis" & sText
                Case 6
                    ptext = "kuus" & sText
                Case 7
                    ptext = "seitse" & sText
                Case 8
                    ptext = "kaheksa" & sText
                Case 9
                    ptext = "üheksa" & sText
                Case 0
                    ptext = "kümme" & sText
            End Select
        End If

        Return ptext
    End Function

    ''' <summary>
    ''' For LAT and LIT this runs eight replacements over the lower- and upper-case forms of four
    ''' letters, with start 1 and count -1 so every occurrence is replaced. CompareMethod.Binary
    ''' overrides the file's Option Compare Text, which would otherwise let a lowercase pattern
    ''' match its uppercase letter and turn it lowercase. Each call works on the previous result.
    ''' Any other language code returns Text unchanged.
    ''' </summary>
    Private Function ChrWConv(Text As String, LangC As String) As String
        Dim outText As String = ""

        Select Case LangC
            Case "LAT", "LIT"
                outText = Replace(Text, "š", "š", 1, -1, CompareMethod.Binary)
                outText = Replace(outText, "ī", "ī", 1, -1, CompareMethod.Binary)
                outText = Replace(outText, "č", "č", 1, -1, CompareMethod.Binary)
                outText = Replace(outText, "ņ", "ņ", 1, -1, CompareMethod.Binary)
                outText = Replace(outText, "Š", "Š", 1, -1, CompareMethod.Binary)
                outText = Replace(outText, "Ī", "Ī", 1, -1, CompareMethod.Binary)
                outText = Replace(outText, "Č", "Č", 1, -1, CompareMethod.Binary)
                outText = Replace(outText, "Ņ", "Ņ", 1, -1, CompareMethod.Binary)
                ChrWConv = outText
            Case Else
                ChrWConv = Text
        End Select
    End Function

    ''' <summary>
    ''' Reports whether a one-row SELECT on TableName runs. Any error raised while building the
    ''' object or reading EOF jumps to L0 and leaves the default False, while reaching the
    ''' assignment gives True even for an empty table. TableName is concatenated into the SQL
    ''' unchanged, so it has to be a plain table name.
    ''' </summary>
    Public Function ExistsTable(ByRef mSAFConnect As ISAFConnect, TableName As String) As Boolean
        On Error GoTo L0

        Dim SAFObj As ISAFObject

        SAFObj = mSAFConnect.Parent.InitObject("SELECT TOP 1 * FROM " & TableName, "", "", "", SAFRecordSetType.SAFRecordSetTypeFFO)
        ' EOF is read while the handler is active, so an error from it also yields False; the
        ' empty If body changes nothing.
        If SAFObj.EOF Then

        End If

        ExistsTable = True

L0:
    End Function

    ''' <summary>
    ''' Follows the ExistsTable pattern for any QueryText: True when InitObject and the EOF read
    ''' raise no error, False otherwise. No rows are read and the object is not returned, so the
    ''' caller learns only success or failure.
    ''' </summary>
    Public Function RunQuery(ByRef mSAFConnect As ISAFConnect, QueryText As String) As Boolean
        On Error GoTo L0

        Dim SAFObj As ISAFObject

        SAFObj = mSAFConnect.Parent.InitObject(QueryText, "", "", "", SAFRecordSetType.SAFRecordSetTypeFFO)
        If SAFObj.EOF Then

        End If

        RunQuery = True

L0:
    End Function

    ''' <summary>
    ''' Walks every field of SAFObj and fixes ID data in place. The first error anywhere jumps to
    ''' L0, so fields after the failing one keep their values, but the debugger attribute is still
    ''' set.
    ''' </summary>
    Public Sub CheckIDFields(ByRef SAFObj As ISAFObject)
        Dim sFN As String = ""
        Dim sIDText As String
        Dim SAFTestObj As ISAFObject
        Dim SAFField As ISAFField
        Dim SAFFields As ISAFFields
        Dim sTObjName As String = ""

        sIDText = ""

        On Error GoTo L0

        ' For VistaDB connections Update is called before any field is read or changed; other
        ' database types go straight to the field loop.
        If SAFObj.SAFConnect.DBType = DBTypeEnum.DBTypeVistaDB Then

            SAFObj.Update()
        End If

        SAFFields = SAFObj.Fields
        For Each SAFField In SAFFields
            sFN = UCase(SAFField.Name)

            ' Fields with FType 1000 and the plain ID key are skipped. Since sFN is upper-case,
            ' the "IDs" test and the list-name tests below match only because Option Compare Text
            ' ignores case.
            If SAFField.FType <> 1000 And sFN <> "ID" Then
                If Left(sFN, 2) = "ID" Then
                    ' A field named ID plus a suffix is checked only when a field with that suffix
                    ' alone exists. Its value is compared with that field's .ID: IDCOMPANY = 5
                    ' with COMPANY.ID = 7 sets IDCOMPANY to 0, while equal values leave it alone.
                    ' A value CInt cannot convert raises an error that ends the loop through L0.
                    If SAFFields.Exists(Mid(sFN, 3)) Then
                        If CInt(SAFObj.Field(sFN)) <> CInt(SAFObj.Field(Mid(sFN, 3) & ".ID")) Then
                            SAFObj.Field(sFN) = 0
                        End If
                    End If
                ElseIf Right(sFN, 3) = "IDs" Then
                    ' Names ending in IDs hold comma lists. Spaces and CRLF pairs are stripped
                    ' first, so "3, 5" becomes "3,5", and a blank list skips the check entirely.
                    sIDText = SAFObj.Field(sFN)
                    sIDText = Replace(Replace(sIDText, " ", ""), vbCrLf, "")

                    If sIDText <> "" Then
                        ' Known list fields map to a target table name, with several fields
                        ' sharing one table. Any other name drops its last three letters, so
                        ' DRSTOREIDS becomes DRSTORE.
                        If sFN = "ArtCompanyIDs" Then
                            sTObjName = "GRCompany"
                        ElseIf sFN = "ArtCompanyCatIDs" Then
                            sTObjName = "GRCompanyCat"
                        ElseIf sFN = "WorkerIDs" Then
                            sTObjName = "EREmployee"
                        ElseIf sFN = "WorkerCatIDs" Then
                            sTObjName = "EREmployeeCat"
                        ElseIf sFN = "AccountIDs" Then
                            sTObjName = "BRAccount"
                        ElseIf sFN = "DocIDs" Then
                            sTObjName = "GDocument"
                        ElseIf sFN = "PartnerIDs" Then
                            sTObjName = "GRCompany"
                        ElseIf sFN = "PartnerCatIDs" Then
                            sTObjName = "GRCompanyCat"
                        ElseIf sFN = "SellerIDs" Then
                            sTObjName = "GRCompany"
                        ElseIf sFN = "SellerCatIDs" Then
                            sTObjName = "GRCompanyCat"
                        ElseIf sFN = "ReceiverIDs" Then
                            sTObjName = "GRCompany"
                        ElseIf sFN = "SenderStoreIDs" Then
                            sTObjName = "DRStore"
                        ElseIf sFN = "SenderStoreCatIDs" Then
                            sTObjName = "DRStoreCat"
                        ElseIf sFN = "SeriesIDs" Then
                            sTObjName = "DRStockReserve"
                        ElseIf sFN = "ExpenseAccountIDs" Then
                            sTObjName = "BRAccount"
                        ElseIf sFN = "MissedPAccountIDs" Then
                            sTObjName = "WRPayAccount"
                        ElseIf sFN = "VacationPAccountIDs" Then
                            sTObjName = "WRPayAccount"
                        ElseIf sFN = "ExtraPAccountIDs" Then
                            sTObjName = "WRPayAccount"
                        Else
                            sTObjName = Left(sFN, Len(sFN) - 3)
                        End If

                        ' The list is rewritten only when TableInfos has the table. It is rebuilt
                        ' from the IDs the query returns, in the order the query yields them, so
                        ' "3,5,9" with no record 9 becomes "3,5", and a list with no matches
                        ' becomes empty.
                        If SAFObj.SAFConnect.Parent.TableInfos.Exists(sTObjName) Then
                            SAFTestObj = SAFObj.SAFConnect.Parent.InitObject("select id from " & sTObjName & " where ID in(" & SafeIDList(sIDText) & ")", "", "", "", SAFRecordSetType.SAFRecordSetTypeO)
                            sIDText = ""
                            Do Until SAFTestObj.EOF
                                sIDText = If(sIDText = "", "", sIDText & ",") & CStr(SAFTestObj.Field("ID"))
                                SAFTestObj.NextRec()
                            Loop
                            SAFObj.Field(sFN) = sIDText
                            SAFTestObj = Nothing
                        End If
                    End If
                End If
            End If
        Next

L0:
        ' Reached both after the loop and after any error, this copies the object's LogServErrors
        ' attribute onto the connection's SAFDebugger attribute.
        SAFObj.SAFConnect.Attributes(ISAFConnectAttributeEnum.SAFDebugger) = SAFObj.Attributes(ISAFObjectAttributeEnum.SAFObjectAttribute_LogServErrors)
    End Sub

    ''' <summary>
    ''' Returns "0", an ID no record has, when no part parses, so the IN list stays valid.
    ''' </summary>
    Private Function SafeIDList(IDText As String) As String
        ' Keeps only the comma-separated parts that parse as Long and writes them back through
        ' CStr, so only integer text reaches the SQL. For example, "7, 012,x" gives "7,12":
        ' TryParse accepts the leading space and leading zero and rejects "x". Empty parts from
        ' ",," are dropped the same way.
        Dim sResult As String = ""
        Dim sPart As String
        Dim lID As Long

        For Each sPart In Split(IDText, ",")
            If Long.TryParse(sPart, lID) Then
                sResult = If(sResult = "", "", sResult & ",") & CStr(lID)
            End If
        Next

        Return If(sResult = "", "0", sResult)
    End Function
End Module
