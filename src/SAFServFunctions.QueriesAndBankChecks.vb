' Helpers for a data-access service layer. Filter arguments are translated between lists of codes
' and lists of record IDs through a linked table. A record is moved one place in its list by
' swapping SortNo with its neighbour, a currency code is picked by document date, and bank
' identifiers are derived or checked. QueryCodeToID and QueryIDToCode are inverses that share the
' ",," escape for a comma inside one code. Option Compare Text makes every =, Like and Select Case
' string test here case-insensitive, including the condition and field-suffix checks.
Option Compare Text

Imports System.Text.RegularExpressions

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.VB6Helper

Partial Public Module SAFServFunctions

    ''' <summary>
    ''' Turns a comma list of codes into a comma list of matching IDs of the linked table. Only =,
    ''' &lt;&gt;, IN, NOT IN and IN QUERY are translated, and only on fields ending in .Code,
    ''' .DXCode or .SAFIndex (any field for IN QUERY); everything else is returned unchanged. When
    ''' no linked table is found or no row matches, the result is never assigned and the caller gets
    ''' Nothing.
    ''' </summary>
    Public Function QueryCodeToID(ByVal pField As String, ByVal pCondition As String, ByVal pArgument As String, ByVal pSourceTableOB As ISAFObject, ByVal pQueryLinkTable As String) As String

        ' Any runtime error jumps to the exit label, so the caller gets whatever result was
        ' assigned so far (usually Nothing) instead of an exception.
        On Error GoTo QueryCodeToID_Err

        'For INLIST with more than one values or a value that contains a "," usien ',,' as delimiter
        'Valid for DocGroupsFilter Field, PayGroups from Payroll, e.t.c.

        Dim I As Integer
        Dim strParams() As String
        Dim ICodes As String
        Dim IIDs As String
        Dim LinkedTableName As String
        Dim LinkedTableCodeField As String
        Dim LinkedTableIDOB As ISAFObject
        Dim ConnectionParams As ISAFParams

        ICodes = ""
        IIDs = ""
        LinkedTableCodeField = ""

        Select Case pCondition
            Case "=", "<>", "IN", "NOT IN", "IN QUERY"
                If (pField Like "*.Code") Or (pField Like "*.DXCode") Or (pField Like "*.SAFIndex") Or (pCondition = "IN QUERY") Then
                    ' ",," stands for a literal comma inside one code: it is parked as "@$" before
                    ' splitting on single commas and restored per item.
                    strParams = Split(Replace(pArgument, ",,", "@$"), ",")
                    ICodes = ""
                    For I = 0 To UBound(strParams)
                        ' Each code is quoted for SQL with inner apostrophes doubled. Example:
                        ' A,,B,C gives 'A,B','C',. An empty argument still yields one empty code
                        ' ''.
                        ICodes = ICodes & "'" & Replace(Replace(strParams(I), "@$", ","), "'", "''") & "',"
                    Next I

                    If Len(ICodes) > 0 Then
                        ICodes = Left$(ICodes, Len(ICodes) - 1)

                        ' IN QUERY names its table directly and always matches on the Code column.
                        If pCondition = "IN QUERY" Then
                            LinkedTableName = pQueryLinkTable
                            LinkedTableCodeField = "Code"
                        Else
                            ' The source object is asked for the table linked to pField. If that
                            ' call fails, the name stays empty and no lookup is made.
                            On Error Resume Next
                            LinkedTableName = ""
                            ConnectionParams = pSourceTableOB.SAFConnect.Parent.newISAFParams()
                            ConnectionParams.ParamsValue("Field") = pField
                            LinkedTableName = pSourceTableOB.Execute("LinkedTableName", ConnectionParams)
                            ' Errors are trapped again from here. The match column is the part of
                            ' pField after its last dot (Lines.DXCode gives DXCode), and a name
                            ' without a dot is used whole.
                            On Error GoTo QueryCodeToID_Err
                                'Fields could be named in original form ie. Header.PayGroups
                            LinkedTableCodeField = Mid$(pField, InStrRev(pField, ".") + 1)
                        End If

                        If Len(LinkedTableName) > 0 Then
                            ' Selects the ID of every row whose code is in the list. Unmatched
                            ' codes simply drop out, and the order is whatever the query returns.
                            LinkedTableIDOB = pSourceTableOB.SAFConnect.Parent.InitObject("SELECT ID FROM " & LinkedTableName & " WHERE " & LinkedTableCodeField & " In (" & ICodes & ")", "", "", "", 3)
                            IIDs = ""
                            Do While Not LinkedTableIDOB.EOF
                                IIDs = IIDs & LinkedTableIDOB.Field("ID") & _
                                    ","
                                LinkedTableIDOB.NextRec()
                            Loop
                            If Len(IIDs) > 0 Then
                                ' Drops the trailing comma. Example: codes 'A','B' matching IDs 4
                                ' and 9 give "4,9".
                                QueryCodeToID = Left$(IIDs, Len(IIDs) - 1)
                            End If
                            LinkedTableIDOB = Nothing
                        End If
                    End If
                Else
                    QueryCodeToID = pArgument
                End If
            Case Else
                QueryCodeToID = pArgument
        End Select

QueryCodeToID_Exit:
        Exit Function
QueryCodeToID_Err:
        GoTo QueryCodeToID_Exit

    End Function

    ''' <summary>
    ''' Inverse of QueryCodeToID under the same condition and field rules: a list of IDs becomes the
    ''' list of codes from the linked table. The output is escaped so it can be fed back through
    ''' QueryCodeToID.
    ''' </summary>
    Public Function QueryIDToCode(ByVal pField As String, ByVal pCondition As String, ByVal pArgument As String, ByVal pSourceTableOB As ISAFObject, ByVal pQueryLinkTable As String) As String

        On Error GoTo QueryIDToCode_Err

        'For INLIST with more than one values or a value that contains a "," usien ',,' as delimiter
        'Valid for DocGroupsFilter Field, PayGroups from Payroll, e.t.c.

        Dim I As Integer
        Dim strParams() As String
        Dim ICodes As String
        Dim IIDs As String
        Dim LinkedTableName As String
        Dim LinkedTableCodeField As String
        Dim LinkedTableIDOB As ISAFObject
        Dim ConnectionParams As ISAFParams

        ICodes = ""
        IIDs = ""
        LinkedTableCodeField = ""

        Select Case pCondition
            Case "=", "<>", "IN", "NOT IN", "IN QUERY"
                If (pField Like "*.Code") Or (pField Like "*.DXCode") Or (pField Like "*.SAFIndex") Or (pCondition = "IN QUERY") Then
                    ' Items that are not numeric are dropped silently, so "5,x,7" queries IDs 5
                    ' and 7. If none remain, no query runs and the result stays Nothing.
                    strParams = Split(pArgument, ",")
                    ICodes = ""
                    For I = 0 To UBound(strParams)
                        If IsNumeric(strParams(I)) Then
                            ICodes = ICodes & strParams(I) & ","
                        End If
                    Next I

                    If Len(ICodes) > 0 Then
                        ICodes = Left$(ICodes, Len(ICodes) - 1)

                        If Len(ICodes) > 0 Then
                            If pCondition = "IN QUERY" Then
                                LinkedTableName = pQueryLinkTable
                                LinkedTableCodeField = "Code"
                            Else
                                On Error Resume Next
                                LinkedTableName = ""
                                ConnectionParams = pSourceTableOB.SAFConnect.Parent.newISAFParams()
                                ConnectionParams.ParamsValue("Field") = pField
                                LinkedTableName = pSourceTableOB.Execute("LinkedTableName", ConnectionParams)
                                On Error GoTo QueryIDToCode_Err
                                    'Fields could be named in original form ie. Header.PayGroups
                                LinkedTableCodeField = Mid$(pField, InStrRev(pField, ".") + 1)
                            End If

                            If Len(LinkedTableName) > 0 Then
                                LinkedTableIDOB = pSourceTableOB.SAFConnect.Parent.InitObject("SELECT " & LinkedTableCodeField & " FROM " & LinkedTableName & " WHERE ID In (" & ICodes & ")", "", "", "", 3)
                                ' If the lookup object could not be created, the function returns
                                ' with no result.
                                If LinkedTableIDOB Is Nothing Then
                                    Exit Function
                                End If
                                IIDs = ""
                                Do While Not LinkedTableIDOB.EOF
                                    ' Commas inside a code are doubled to ",," so the joined list
                                    ' splits back correctly in QueryCodeToID. Example: codes "A,B"
                                    ' and "C" give "A,,B,C".
                                    IIDs = IIDs & Replace$(LinkedTableIDOB.Field(LinkedTableCodeField), ",", ",,") & _
                                        ","
                                    LinkedTableIDOB.NextRec()
                                Loop
                                If Len(IIDs) > 0 Then
                                    QueryIDToCode = Left$(IIDs, Len(IIDs) - 1)
                                End If
                                LinkedTableIDOB = Nothing
                            End If
                        End If
                    End If
                Else
                    QueryIDToCode = pArgument
                End If
            Case Else
                QueryIDToCode = pArgument
        End Select

QueryIDToCode_Exit:
        Exit Function
QueryIDToCode_Err:
        GoTo QueryIDToCode_Exit

    End Function


    ''' <summary>
    ''' Moves the current record of Params("OB") one place up or down by swapping its SortNo with
    ''' the neighbour in that direction and saving both rows. Returns True only when a neighbour
    ''' existed and both updates ran. At either end of the data the cursor goes back to the record
    ''' and False is returned. A Direction other than the two move constants changes nothing.
    ''' </summary>
    Public Function MoveRecord(ByRef Params As ISAFParams) As Boolean
        Dim SourceOB As ISAFObject
        Dim SourceBookmark As Object
        Dim SourceBookmarkSort As Integer
        Dim DestBookmark As Object
        Dim DestBookmarkSort As Integer
        Dim Result As Boolean

        Result = False
        SourceOB = Params.ParamsValue("OB")

        If Params.ParamsValue("Direction") = SAF_MOVE_DOWN Then
            If Not SourceOB.EOF Then
                SourceBookmark = SourceOB.Bookmark
                ' Example: the source has SortNo 3 and the next record has 4; after the two
                ' updates the source holds 4 and the neighbour holds 3.
                SourceBookmarkSort = SourceOB.Field("SortNo")
                SourceOB.NextRec()
                If Not SourceOB.EOF Then
                    DestBookmark = SourceOB.Bookmark
                    DestBookmarkSort = SourceOB.Field("SortNo")
                    ' The neighbour is written first while the cursor is on it. The source is then
                    ' reached again through its saved bookmark.
                    SourceOB.Field("SortNo") = SourceBookmarkSort
                    SourceOB.Update()
                    SourceOB.Bookmark = SourceBookmark
                    SourceOB.Field("SortNo") = DestBookmarkSort
                    SourceOB.Update()
                    ' With fixed ordering, the neighbour's bookmark is stored under the negated
                    ' attribute, the current Order is reassigned so the rows re-sort, and the
                    ' cursor goes to that bookmark. Otherwise a requery makes the new SortNo
                    ' values take effect.
                    If SourceOB.Attributes(SAF_DATA_FIXED_ORDER) Then
                        SourceOB.Attributes(-SAF_DATA_FIXED_ORDER) = DestBookmark
                        SourceOB.Order = SourceOB.Order
                        SourceOB.Bookmark = DestBookmark
                    Else
                        SourceOB.Requery(True)
                    End If
                    Result = True
                Else
                    ' There is no neighbour below, so the cursor returns to the starting record
                    ' and False is reported.
                    SourceOB.Bookmark = SourceBookmark
                End If
            End If
        ElseIf Params.ParamsValue("Direction") = SAF_MOVE_UP Then
            If Not SourceOB.BOF Then
                SourceBookmark = SourceOB.Bookmark
                SourceBookmarkSort = SourceOB.Field("SortNo")
                ' The upward move mirrors the downward one, using PrevRec and BOF.
                SourceOB.PrevRec()
                If Not SourceOB.BOF Then
                    DestBookmark = SourceOB.Bookmark
                    DestBookmarkSort = SourceOB.Field("SortNo")
                    SourceOB.Field("SortNo") = SourceBookmarkSort
                    SourceOB.Update()
                    SourceOB.Bookmark = SourceBookmark
                    SourceOB.Field("SortNo") = DestBookmarkSort
                    SourceOB.Update()
                    If SourceOB.Attributes(SAF_DATA_FIXED_ORDER) Then
                        SourceOB.Attributes(-SAF_DATA_FIXED_ORDER) = DestBookmark
                        SourceOB.Order = SourceOB.Order
                        SourceOB.Bookmark = DestBookmark
                    Else
                        SourceOB.Requery(True)
                    End If
                    Result = True
                Else
                    SourceOB.Bookmark = SourceBookmark
                End If
            End If
        End If
        SourceOB = Nothing
        MoveRecord = Result

    End Function
    ''' <summary>
    ''' Returns the first three characters of the code of either the BaseCurrency or the RefCurrency
    ''' option's currency. The choice depends on DocDate against the date in the ShowEEKFrom user
    ''' option. Returns "" when no currency row matches.
    ''' </summary>
    Public Function BaseCurrencyCode(ByRef SAFConnect As ISAFConnect, ByVal DocDate As Date) As String
        Dim GRCurrency As ISAFObject
        Dim RefCurrencySet As Boolean
        Dim RefCurrencyName As String

        BaseCurrencyCode = ""
        RefCurrencySet = SAFConnect.GetOption(0, "GRCurrency", "CurrencyChanged", 0)
        Dim EEKDate As Date = Date.FromOADate(CDbl(SAFConnect.GetUserOption(0, "EURReady", "ShowEEKFrom", 0)))
        Dim CurrencyID As Integer = CInt(SAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0))

        ' The switch date counts only when both dates lie after a fixed OLE date threshold. The
        ' CurrencyChanged flag reverses which side of it uses BaseCurrency. Example: flag False
        ' and DocDate before the switch date gives BaseCurrency; the same flag with DocDate on or
        ' after it and RefCurrency ID 5 gives RefCurrency. A RefCurrency ID of 0 always gives
        ' BaseCurrency.
        If EEKDate > Date.FromOADate(36526) And DocDate > Date.FromOADate(36526) Then
            If (DocDate < EEKDate And Not RefCurrencySet) Or _
                (DocDate >= EEKDate And RefCurrencySet) Or CurrencyID = 0 Then
                RefCurrencyName = "BaseCurrency"
            Else
                RefCurrencyName = "RefCurrency"
            End If
        Else
            RefCurrencyName = "BaseCurrency"
        End If

        GRCurrency = Nothing
        ' The option value holds the currency ID as text, so the ID is cast to nvarchar for the
        ' join. RefCurrencyName is always one of the two literals set above.
        GRCurrency = SAFConnect.Parent.InitObject("SELECT C.Code FROM GRCurrency C INNER JOIN SAFOption O ON cast(C.ID as nvarchar)=O.OptValue WHERE O.Category='GRCurrency' AND O.Name=N'" & RefCurrencyName & "'", "", "", "", 1)
        If Not GRCurrency.EOF Then
            BaseCurrencyCode = Left$(GRCurrency.Field("code"), 3)
        End If
        GRCurrency = Nothing

    End Function

    ''' <summary>
    ''' Maps characters 5 and 6 of the account number to a three-digit bank code through a fixed
    ''' table. A shorter input, a non-numeric pair or a pair not in the table gives "". Example: an
    ''' account whose fifth and sixth characters are 42 gives 742.
    ''' </summary>
    Public Function GetBankCode(ByVal AccountNo As String) As String
        Dim BankCode As String

        AccountNo = Mid$(AccountNo, 5, 2)
        BankCode = ""
        If Not AccountNo = "" And IsNumeric(AccountNo) Then
            If Left$(AccountNo, 2) = "88" Then BankCode = "699"
            If Left$(AccountNo, 2) = "42" Then BankCode = "742"
            If Left$(AccountNo, 2) = "16" Then BankCode = "160"
            If Left$(AccountNo, 2) = "10" Then BankCode = "401"
            If Left$(AccountNo, 2) = "22" Then BankCode = "767"
            If Left$(AccountNo, 2) = "96" Then BankCode = "696"
            If Left$(AccountNo, 2) = "17" Then BankCode = "801"
            If Left$(AccountNo, 2) = "12" Then BankCode = "700"
            If Left$(AccountNo, 2) = "55" Then BankCode = "798"
            If Left$(AccountNo, 2) = "33" Then BankCode = "720"
            If Left$(AccountNo, 2) = "83" Then BankCode = "695"
            If Left$(AccountNo, 2) = "00" Then BankCode = "793"
            If Left$(AccountNo, 2) = "51" Then BankCode = "690"
            If Left$(AccountNo, 2) = "77" Then BankCode = "689"
            If Left$(AccountNo, 2) = "75" Then BankCode = "697"
        End If
        GetBankCode = BankCode
    End Function

    ''' <summary>
    ''' In a Module, Sub New is the shared constructor, so the registration happens once, before any
    ''' member here is first used.
    ''' </summary>
    Sub New()
        ' Chr and Asc go through the ANSI code page, which .NET has only once the code-page
        ' provider is registered.
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
    End Sub

    ''' <summary>
    ''' Builds UTF-8 bytes for each UTF-16 character and stores each byte as one character via Chr,
    ''' giving a byte string held in a .NET string. Example: é (233) gives &amp;HC3, from 233\64 = 3
    ''' Or &amp;HC0, then &amp;HA9, from 233 And &amp;H3F = 41 Or &amp;H80.
    ''' </summary>
    Public Function UTF8_Encode(ByVal inp As String) As String
        Dim encoded As String = ""    ' the return string
        Dim current As String = ""    ' current character (inp[i])
        Dim asc As Integer            ' unicode value
        Dim b1 As String = ""         ' the three bytes that will
        Dim b2 As String = ""         ' be used to create the
        Dim b3 As String = ""         ' UTF-8 value

        Dim i As Integer
        Dim strTemp As New System.Text.StringBuilder
        For i = 1 To Len(inp)
            current = Mid$(inp, i, 1)
            asc = AscW(current)
            If asc < 128 Then
                strTemp.Append(current)
            ElseIf asc < 2048 Then
                ' This is the two-byte form for values 128 to 2047: marker 110 with the top five
                ' bits, then marker 10 with the low six. And binds tighter than Or here.
                b1 = Chr(asc \ &H40 Or &HC0)
                b2 = Chr(asc And &H3F Or &H80)
                strTemp.Append(b1 + b2)
            Else
                ' This is the three-byte form: marker 1110 with the top four bits, then two groups
                ' of six bits, each under marker 10.
                b1 = Chr(asc \ &H1000 Or &HE0)
                b2 = Chr(asc \ &H40 And &H3F Or &H80)
                b3 = Chr(asc And &H3F Or &H80)
                strTemp.Append(b1 + b2 + b3)
            End If
        Next

        UTF8_Encode = strTemp.ToString
    End Function

    ''' <summary>
    ''' Reverses UTF8_Encode by reading each character's ANSI byte value through Asc and classifying
    ''' it by its high bits. A lead byte sets extra_bytes to the sequence length and starts
    ''' unicode_value. Each continuation byte decrements extra_bytes and shifts in six bits, and the
    ''' character is emitted when the count reaches 1. Both variables carry state across loop
    ''' iterations.
    ''' </summary>
    Public Function UTF8_Decode(ByVal inp As String) As String
        Dim i As Integer
        Dim c As Integer
        Dim c2 As String
        Dim outp As String

        outp = ""
        Dim strTemp As New System.Text.StringBuilder

        Dim extra_bytes As Integer
        Dim unicode_value As Integer

        For i = 1 To Len(inp)
            c2 = Mid(inp, i, 1)
            c = Asc(c2)

            ' The tests run from the longest marker down, because the 1111, 1110 and 110 prefixes
            ' overlap under And. Example: for bytes C3 A9, C3 matches 110, giving value 3 and
            ' length 2; A9 then gives 3*64+41 = 233 with count 1, so é is appended.
            If (c And 240) = 240 Then
                extra_bytes = 4
                unicode_value = c And 7
            ElseIf (c And 224) = 224 Then
                extra_bytes = 3
                unicode_value = c And 15
            ElseIf (c And 192) = 192 Then
                extra_bytes = 2
                unicode_value = c And 31
            ElseIf (c And 128) = 128 Then
                extra_bytes = extra_bytes - 1
                unicode_value = unicode_value * 64 + (c And 63)
                If extra_bytes = 1 Then
                    ' A four-byte sequence is above U+FFFF and becomes a surrogate pair.
                    strTemp.Append(If(unicode_value > &HFFFF, Char.ConvertFromUtf32(unicode_value), ChrW(unicode_value)))
                End If
            ElseIf c < 128 Then
                strTemp.Append(c2)
            End If
        Next

        UTF8_Decode = strTemp.ToString
    End Function

    ''' <summary>
    ''' Fills entry index of the "SPParams" sub-params with type, direction and value for a
    ''' stored-procedure call. Size is written only when non-zero, since an omitted Optional Integer
    ''' arrives as 0.
    ''' </summary>
    Public Sub AddSPParams(ByRef Params As ISAFParams, ByVal index As Integer, ByVal ParamType As Integer, ByVal Direction As Integer, Optional ByVal Value As Object = Nothing, Optional ByVal Size As Integer = Nothing)
        Dim SPParamOB As ISAFParams
        SPParamOB = Params.ParamsObject("SPParams")
        SPParamOB.ParamsValue(index, "Type") = ParamType
        If Not Size = Nothing Then SPParamOB.ParamsValue(index, "Size") = Size
        SPParamOB.ParamsValue(index, "Direction") = Direction
        SPParamOB.ParamsValue(index, "Value") = Value
    End Sub

    ' CEC-18 (InverseIBAN.vb)
    Public Function CheckIBAN(ByVal IBAN As String) As String
        'Is done according to the FORMAL Specifications and according to the Austrian IBAN verification routine
        Dim ID As Integer
        Dim Formstr As String
        Dim STR As String = ""
        Dim Chck As Integer
        Dim minstr As String = ""
        Formstr = ""
        CheckIBAN = ""
        ' Computes IBAN check digits by the mod-97 method and returns the input with the country
        ' letters upper-cased and the new digits at positions 3-4. Returns "" when, after spaces
        ' are removed, the length is outside 15-34, the start is not two letters then two digits,
        ' or a character is neither digit nor letter. Everything after position 4 is copied from
        ' the original input, spaces included.
        STR = Replace(IBAN, " ", "")

        If Len(STR) < 15 Or Len(STR) > 34 Then
            Exit Function
        End If

        Dim RegVal As Boolean

        ' Input that does not start with two letters followed by two digits returns "".
        RegVal = Regex.IsMatch(STR, "^[a-zA-Z]{2}[0-9]{2}", RegexOptions.CultureInvariant)

        If RegVal = False Then
            Exit Function
        End If
        ' The country letters and "00" take the place of the check digits at the end, which is the
        ' layout the mod-97 calculation works on.
        STR = Mid(STR, 5) & Left(STR, 2) & "00"

        ID = 1
        Do While ID <= Len(STR)
            If Not Double.TryParse(Mid(STR, ID, 1), 0) Then
                ' Letters become two-digit numbers from A=10 to Z=35 (character code minus 55, so
                ' D gives 13). The extra ID increment skips the second digit just inserted.
                If (AscW(UCase(Mid(STR, ID))) - 55) < 10 OrElse (AscW(UCase(Mid(STR, ID))) - 55) > 35 Then
                    Exit Function
                Else
                    STR = Left(STR, ID - 1) & Vb6Format((AscW(UCase(Mid(STR, ID))) - 55), "00") & Mid(STR, ID + 1)
                    ID = ID + 1

                End If

            End If
            ID = ID + 1
        Loop

        'Checks code
        ID = 0
        minstr = STR
        ' The long number is reduced five digits at a time: the remainder, at most two digits, is
        ' prefixed to the rest, which keeps each chunk within Integer range. Example: 12345678
        ' gives 12345 mod 97 = 26, so the string becomes 26678 and the loop stops.
        Do While Len(minstr) > 5
            Formstr = Left(minstr, 5)
            If Len(minstr) > 5 Then
                minstr = Right(minstr, Len(minstr) - 5)
            End If
            ID = Formstr
            minstr = (ID Mod 97) & minstr
        Loop


        If IsNumeric(minstr) Then
            ' Continuing the example, 26678 mod 97 = 3, so the check digits are 98 - 3 = 95,
            ' formatted to two places.
            Chck = 98 - (CInt(minstr) Mod 97)
        Else
            Exit Function
        End If

        CheckIBAN = UCase(Left(IBAN, 2)) & Vb6Format(Chck, "00") & Mid(IBAN, 5)
    End Function

    ''' <summary>
    ''' Checks the BIC layout. Only if it is valid is the trimmed, space-free, upper-case form
    ''' written back into the ByRef BIC; an invalid input leaves BIC untouched and returns False.
    ''' </summary>
    Public Function CheckBIC(ByRef BIC As String) As Boolean
        Dim RtnStr As String
        Dim sChar As String
        Dim I As Integer
        CheckBIC = False
        RtnStr = Trim(BIC)
        RtnStr = Replace(RtnStr, " ", "")

        If Len(RtnStr) <> 8 And Len(RtnStr) <> 11 Then
            Exit Function
        End If

        RtnStr = UCase(RtnStr)

        ' The first six characters must be letters A-Z.
        For I = 1 To 6
            sChar = Mid(RtnStr, I, 1)
            If AscW(sChar) < AscW("A") OrElse AscW(sChar) > AscW("Z") Then
                Exit Function
            End If
        Next


        sChar = Mid(RtnStr, 7, 1)
        ' The seventh character may be a letter or a digit from 2 to 9, so 0 and 1 are rejected.
        If (AscW(sChar) < AscW("A") OrElse AscW(sChar) > AscW("Z")) AndAlso (AscW(sChar) < AscW("2") OrElse AscW(sChar) > AscW("9")) Then
            Exit Function
        End If

        sChar = Mid(RtnStr, 8, 1)
        ' The eighth character may be any digit or any letter except O.
        If (AscW(sChar) < AscW("A") OrElse AscW(sChar) > AscW("Z") OrElse sChar = "O") AndAlso (AscW(sChar) < AscW("0") OrElse AscW(sChar) > AscW("9")) Then
            Exit Function
        End If

        ' The optional three-character tail of an 11-character BIC must be letters or digits.
        If Len(RtnStr) = 11 Then
            For I = 9 To 11
                sChar = Mid(RtnStr, I, 1)
                If (AscW(sChar) < AscW("A") OrElse AscW(sChar) > AscW("Z")) AndAlso (AscW(sChar) < AscW("0") OrElse AscW(sChar) > AscW("9")) Then
                    Exit Function
                End If
            Next I
        End If

        CheckBIC = True
        BIC = RtnStr

    End Function


End Module
