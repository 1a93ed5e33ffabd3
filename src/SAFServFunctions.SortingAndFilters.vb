' Provides shared helpers: an in-place quicksort for one- and two-dimensional Object arrays, a
' uniqueness check of a record's Code, DXCode and SAFIndex against its own table, Min and Max for
' pairs of numbers or dates, and a builder for the current user's row-security filter.
' GetTableFilter reads the table's info params to choose a security object and category, fetches
' the matching rights condition, and reshapes it into a WHERE fragment, a comma-separated ID list
' or a subselect, depending on its flags. CheckUniqueFields and GetTableFilter both run SQL
' through the connection's Parent.InitObject and double single quotes in the text values they
' embed. Option Compare Text makes this module's string comparisons ignore case, including the
' late-bound comparisons in ArraySort, the field equality tests, InStr, the EXCL prefix test and
' the Replace calls that give no Compare argument.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Module SAFServFunctions
	
	'--- This is an optimized quicksort routine.
	'--- Two-dimensional arrays are sorted by their first column, moving whole rows.
	Public Sub ArraySort(ByRef pArray As Object)
        ' Both scans stop on a value equal to the pivot, so such values are swapped rather than
        ' skipped, and ranges full of duplicates still split near the middle; the result is
        ' ascending order but not stable.
        Dim lo, hi As Integer 'scan positions
        ' Index i is the slot of the range being worked on, and a push overwrites that slot
        ' because its bounds are already copied to tempBeg and tempEnd; after the current range is
        ' finished, i is decremented to pop the last range pushed. Since the smaller part is
        ' always handled next and only the larger is pushed, stack depth stays near log2 of the
        ' element count, so 65 slots are enough for any Integer-indexed array.
        Dim begArray(64) As Integer 'stack of range starts
        ' Worked trace for {3,1,2}: the middle element 1 is swapped to the front, giving {1,3,2};
        ' both scans end with hi=0, so pivot=0, range (1,2) is pushed, and the empty left part
        ' ends the inner loop. Popping (1,2) then swaps 3 and 2, giving {1,2,3}.
        Dim tempBeg, pivot, pivot_index, i, k As Integer
        ' Holds one element during a swap in the one-dimensional case; rows of a two-dimensional
        ' array go through exchArray instead.
        Dim tempobj As Object 'swap element
        'array is two-dimensional
        Dim TWODIM As Boolean
        'first column of a two-dimensional array
        Dim STARTAT As Integer
        'row buffer used to swap rows of a two-dimensional array
        Dim exchArray() As Object
        'UPBOUND is the higher array column count limit
        Dim UPBOUND As Integer
        ' Used in step with begArray: slot n of each array together describes one pending range.
        Dim endArray(64) As Integer 'stack of range ends
        ' The inclusive end of the range being partitioned; it shrinks to pivot-1 when the left
        ' part is the one kept.
        Dim tempEnd As Integer

        ' Stays Nothing for one-dimensional input, because it is only sized and used when TWODIM
        ' is set.
        exchArray = Nothing 'prep temp array for use
1:      If Not IsArray(pArray) Then
2:          Exit Sub
3:      End If
        ' If the rank check fails, TWODIM stays False and the array is handled as one-dimensional.
        On Error Resume Next
        'get array rank
4:      If DirectCast(pArray, Array).Rank = 2 Then
            'get array limits
5:          UPBOUND = DirectCast(pArray, Array).GetUpperBound(1)
6:          TWODIM = True
7:          STARTAT = DirectCast(pArray, Array).GetLowerBound(1)
8:          ReDim exchArray(UPBOUND)
9:      End If
        ' From here on, any error reaches the caller; the array must be castable to Object() or
        ' Object(,) (for example String() works, Integer() does not), otherwise the DirectCast
        ' calls below fail.
        On Error GoTo 0 'clear error
10:     begArray(0) = LBound(pArray, 1) 'assign initial from lbound
11:     endArray(0) = UBound(pArray, 1) 'assign initial from ubound
12:     i = 0 'start with first range
13:     While i >= 0
14:         tempBeg = begArray(i)
15:         tempEnd = endArray(i)
16:         While tempBeg < tempEnd
                'Set pivot point in the middle
17:             pivot_index = tempBeg + (tempEnd - tempBeg) \ 2
                'swap pivot element to the start of the range
18:             If TWODIM Then
19:                 For k = STARTAT To UPBOUND
20:                     exchArray(k) = DirectCast(pArray, Object(,))(tempBeg, k)
21:                 Next k
22:                 For k = STARTAT To UPBOUND
23:                     DirectCast(pArray, Object(,))(tempBeg, k) = DirectCast(pArray, Object(,))(pivot_index, k)
24:                 Next k
25:                 For k = STARTAT To UPBOUND
26:                     DirectCast(pArray, Object(,))(pivot_index, k) = exchArray(k)
27:                 Next k
28:             Else
29:                 tempobj = DirectCast(pArray, Object())(tempBeg)
30:                 DirectCast(pArray, Object())(tempBeg) = DirectCast(pArray, Object())(pivot_index)
31:                 DirectCast(pArray, Object())(pivot_index) = tempobj
32:             End If
33:             lo = tempBeg + 1
34:             hi = tempEnd
35:             Do
36:                 If TWODIM Then
37:                     While lo < hi
38:                         If DirectCast(pArray, Object(,))(tempBeg, STARTAT) <= DirectCast(pArray, Object(,))(lo, STARTAT) Then Exit While
39:                         lo = lo + 1
40:                     End While
41:                     While hi >= lo
42:                         If DirectCast(pArray, Object(,))(hi, STARTAT) <= DirectCast(pArray, Object(,))(tempBeg, STARTAT) Then Exit While
43:                         hi = hi - 1
44:                     End While
45:                     If lo >= hi Then Exit Do
46:                     For k = STARTAT To UPBOUND
47:                         exchArray(k) = DirectCast(pArray, Object(,))(lo, k)
48:                     Next k
49:                     For k = STARTAT To UPBOUND
50:                         DirectCast(pArray, Object(,))(lo, k) = DirectCast(pArray, Object(,))(hi, k)
51:                     Next k
52:                     For k = STARTAT To UPBOUND
53:                         DirectCast(pArray, Object(,))(hi, k) = exchArray(k)
54:                     Next k
55:                 Else
56:                     While lo < hi
57:                         If DirectCast(pArray, Object())(tempBeg) <= DirectCast(pArray, Object())(lo) Then Exit While
58:                         lo = lo + 1
59:                     End While
60:                     While hi >= lo
61:                         If DirectCast(pArray, Object())(hi) <= DirectCast(pArray, Object())(tempBeg) Then Exit While
62:                         hi = hi - 1
63:                     End While
64:                     If lo >= hi Then Exit Do
65:                     tempobj = DirectCast(pArray, Object())(lo)
66:                     DirectCast(pArray, Object())(lo) = DirectCast(pArray, Object())(hi)
67:                     DirectCast(pArray, Object())(hi) = tempobj
68:                 End If
69:                 hi = hi - 1
70:                 lo = lo + 1
71:             Loop
                'move pivot element to its final position
72:             If TWODIM Then
73:                 For k = STARTAT To UPBOUND
74:                     exchArray(k) = DirectCast(pArray, Object(,))(tempBeg, k)
75:                 Next k
76:                 For k = STARTAT To UPBOUND
77:                     DirectCast(pArray, Object(,))(tempBeg, k) = DirectCast(pArray, Object(,))(hi, k)
78:                 Next k
79:                 For k = STARTAT To UPBOUND
80:                     DirectCast(pArray, Object(,))(hi, k) = exchArray(k)
81:                 Next k
82:             Else
83:                 tempobj = DirectCast(pArray, Object())(tempBeg)
84:                 DirectCast(pArray, Object())(tempBeg) = DirectCast(pArray, Object())(hi)
85:                 DirectCast(pArray, Object())(hi) = tempobj
86:             End If
87:             pivot = hi
                'push the larger part, go on with the smaller part
88:             If pivot - tempBeg <= tempEnd - pivot Then
89:                 If pivot + 1 < tempEnd Then
90:                     begArray(i) = pivot + 1
91:                     endArray(i) = tempEnd
92:                     i = i + 1
93:                 End If
94:                 tempEnd = pivot - 1
95:             Else
96:                 If pivot - 1 > tempBeg Then
97:                     begArray(i) = tempBeg
98:                     endArray(i) = pivot - 1
99:                     i = i + 1
100:                End If
101:                tempBeg = pivot + 1
102:            End If
103:        End While
104:        i = i - 1
105:    End While
    End Sub
	
	
	''' <summary>
	''' Returns a translated "must be unique" message for the first of Code, DXCode and SAFIndex
	''' that another row of the same table already holds. It returns Nothing when there is no clash,
	''' the record is missing or at EOF/BOF, or an error occurs, and VB treats Nothing as equal to
	''' "". Only the first row returned is inspected, and Code is tested before DXCode, which is
	''' tested before SAFIndex.
	''' </summary>
	Public Function CheckUniqueFields(ByRef RegOBJ As ISAFObject) As String
        ' Collects ", DXCode" and ", SAFIndex" for the select list; InStr later checks it so that
        ' only columns actually selected are compared.
        Dim sFields As String
        ' Collects " OR field=N'value'" terms, so one query finds a clash on any of the fields,
        ' e.g. WHERE (Code = N'A1' OR DXCode=N'X') AND ID <> 42.
        Dim sValues As String
        Dim ReqObj As ISAFObject

        ' With both strings empty the query checks Code alone, which happens when neither optional
        ' field has a value.
        sFields = ""
        sValues = ""

1:      If RegOBJ Is Nothing Then
2:          Exit Function
3:      End If

4:      If RegOBJ.EOF = True Or RegOBJ.BOF = True Then
5:          Exit Function
6:      End If

7:      With RegOBJ

            ' Errors from probing the optional fields below do not stop the check.
            On Error Resume Next

8:          If .Fields.Item("DXCode").Name = "" Then
                'Not a field in this reg
9:          Else
10:             If CStr(.Field("DXCode")) <> "" Then
11:                 sFields = sFields & ", DXCode"
12:                 sValues = sValues & " OR DXCode=N'" & Replace(.Field("DXCode"), "'", "''", Compare:=CompareMethod.Binary) & "'"
13:             End If
14:         End If

15:         If .Fields.Exists("SAFIndex") Then
16:             If .Fields.Item("SAFIndex").Name = "" Then
                    'Not a field in this reg
17:             Else
18:                 If CStr(.Field("SAFIndex")) <> "" Then
19:                     sFields = sFields & ", SAFIndex"
20:                     sValues = sValues & " OR SAFIndex=N'" & Replace(.Field("SAFIndex"), "'", "''", Compare:=CompareMethod.Binary) & "'"
21:                 End If
22:             End If
23:         End If

            ' A new record has no saved row, so the ID exclusion is added only for existing
            ' records, which keeps a record from clashing with itself; any error from here on
            ' jumps to Err2 and no message is returned.
            On Error GoTo Err2

24:         ReqObj = RegOBJ.SAFConnect.Parent.InitObject("SELECT Code" & sFields & " FROM " & CStr(.Attributes(ISAFObjectAttributeEnum.SAFObj_TABLENAME)) & " WHERE (Code = N'" & Replace(.Field("Code"), "'", "''", Compare:=CompareMethod.Binary) & "'" & sValues & If(CBool(.Attributes(ISAFObjectAttributeEnum.SAFObj_NEW)), ")", ") AND ID <> " & CStr(.Field("ID"))), "", "", "", SAFRecordSetType.SAFRST_READONLY)

25:         If ReqObj.EOF Then
26:         ElseIf CStr(ReqObj.Field("Code")) = CStr(.Field("Code")) Then

27:             CheckUniqueFields = .SAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFLANG_PORTUGUESE, SAFLanguageEnum.SAFLANG_ENGLISH) & " (" & CStr(.Field("Code")) & ") - " & .SAFConnect.Parent.Translate("Err_MustBeUnique", SAFLanguageEnum.SAFLANG_PORTUGUESE, SAFLanguageEnum.SAFLANG_ENGLISH)

            ' DXCode and SAFIndex are compared only when they are in the select list.
28:         ElseIf InStr(sFields, ", DXCode") > 0 AndAlso CStr(ReqObj.Field("DXCode")) = CStr(.Field("DXCode")) Then

29:             CheckUniqueFields = .SAFConnect.Parent.Translate("DXCode", SAFLanguageEnum.SAFLANG_PORTUGUESE, SAFLanguageEnum.SAFLANG_ENGLISH) & " (" & CStr(.Field("DXCode")) & ") - " & .SAFConnect.Parent.Translate("Err_MustBeUnique", SAFLanguageEnum.SAFLANG_PORTUGUESE, SAFLanguageEnum.SAFLANG_ENGLISH)

30:         ElseIf InStr(sFields, ", SAFIndex") > 0 AndAlso CStr(ReqObj.Field("SAFIndex")) = CStr(.Field("SAFIndex")) Then

31:             CheckUniqueFields = .SAFConnect.Parent.Translate("SAFIndex", SAFLanguageEnum.SAFLANG_PORTUGUESE, SAFLanguageEnum.SAFLANG_ENGLISH) & " (" & CStr(.Field("SAFIndex")) & ") - " & .SAFConnect.Parent.Translate("Err_MustBeUnique", SAFLanguageEnum.SAFLANG_PORTUGUESE, SAFLanguageEnum.SAFLANG_ENGLISH)

32:         End If
33:     End With
' Reached both by falling through and on error; in either case the result is whatever message, if
' any, was set above.
Err2:
    End Function
	
	
	''' <summary>
	''' Returns the original argument, not its converted value, when both arguments are numeric
	''' (compared as Decimal) or both are dates. For example, Min("10", 9) returns 9 because
	''' CDec("10") is 10. Mixed or other pairs return Nothing, and numbers outside the Decimal range
	''' make CDec raise an overflow.
	''' </summary>
	Function Min(ByVal VAL1 As Object, ByVal VAL2 As Object) As Object
		
		' The result for any pair that is neither all-numeric nor all-date.
		Min = Nothing
		
		' The numeric test comes first, so a pair that passes both tests is compared as numbers.
		If IsNumeric(VAL1) And IsNumeric(VAL2) Then
			' On equal values the Else branch returns VAL2.
			If CDec(VAL1) < CDec(VAL2) Then
				Min = VAL1
			Else
				Min = VAL2
			End If
		ElseIf IsDate(VAL1) And IsDate(VAL2) Then 
			' Only reached when at least one value is not numeric.
			If CDate(VAL1) < CDate(VAL2) Then
				Min = VAL1
			Else
				Min = VAL2
			End If
		End If
		
	End Function
	
	
	''' <summary>
	''' Mirrors Min: it returns the larger original argument for two numbers (compared as Decimal)
	''' or two dates, returns VAL2 on a tie, and returns Nothing otherwise.
	''' </summary>
	Function Max(ByVal VAL1 As Object, ByVal VAL2 As Object) As Object
		
		' The result when the pair is neither all-numeric nor all-date.
		Max = Nothing
		
		If IsNumeric(VAL1) And IsNumeric(VAL2) Then
			If CDec(VAL1) > CDec(VAL2) Then
				Max = VAL1
			Else
				Max = VAL2
			End If
		ElseIf IsDate(VAL1) And IsDate(VAL2) Then 
			If CDate(VAL1) > CDate(VAL2) Then
				Max = VAL1
			Else
				Max = VAL2
			End If
		End If
		
	End Function
	
	
    ''' <summary>
    ''' Builds the current user's record filter from the first active safurights row for the table's
    ''' security object and category. The result is empty when rights are not checked, when the
    ''' table has no category, when no active right row exists, or when the condition is blank. An
    ''' error gives a filter that no record passes. ExclusiveFilter is only ever set to True, so it
    ''' must come in as False.
    ''' </summary>
    Public Function GetTableFilter(ByVal SAFConnect As ISAFConnect, ByVal SAFType As String, Optional ByVal IDListOnly As Boolean = False, Optional ByVal Alias_Renamed As String = "", Optional ByVal SubSelect As Boolean = False, Optional ByRef ExclusiveFilter As Boolean = False) As String
        ' Fills IDsList from slot 0; it is reset after the master pass so the IDListOnly pass
        ' starts at slot 0 again.
        Dim ci As Integer
        ' Sized from rs.Count and filled row by row until EOF, then joined with commas.
        Dim IDsList() As String

        ' Reused in turn for the rights query, the master-table ID query, the table's own ID query
        ' and the object that runs ParseFields.
        Dim rs As ISAFObject
        ' Set when the table's SecObject differs from SAFType; the condition is then evaluated on
        ' the master object and replaced by a filter on this table's link column.
        Dim llExistenFilter As Boolean
        ' In the IDListOnly pass it is built as "," plus the joined IDs and the leading comma is
        ' stripped, e.g. IDs 3 and 5 give ",3,5" and then "3,5".
        Dim lsIDsMasterList As String
        ' Example: fcondition "#.IDSeller = #UID" for user 7 with Alias_Renamed "A" becomes
        ' "A.IDSeller = 7", and "#uid" would also match because of text compare.
        Dim lsExpression1 As String
        ' Taken from SecCategory if present, otherwise from the first true flag among isDocument,
        ' isRegister, isReport and CanAdminister; if none is true, the function returns "" through
        ' Err0.
        Dim lsCategory As String
        ' The link column: WRPerson and ERPerson both use IDWRPerson, and any other master uses
        ' "ID" plus its name, e.g. Order gives IDOrder.
        Dim lsFieldName As String

        ' The first query accepts only table-level rights (empty fieldname) and uses
        ' SAFRST_SPECIAL; if that yields Nothing, it is retried without the fieldname test using
        ' SAFRST_NORMAL.
        Dim lsSQL As String

        ' Inserted unquoted into the rights query and substituted for each #UID in the condition.
        Dim UserID As String

        ' Both clauses come back from ParseFields through rsd and are used only for the SubSelect
        ' form "SELECT A23.ID FROM <from> WHERE <condition>"; the parsed expression is preferred,
        ' and the returned Where is used when that expression is blank.
        Dim lsFromClause As String
        Dim lsWhereClause As String

        ' First holds the table's info params (SecCategory, SecObject and the category flags),
        ' then is replaced by a new param set that carries the SelectQuery for ParseFields.
        Dim rsd As ISAFParams

        ' Defaults to SAFType, so without a SecObject the rights are looked up under the table's
        ' own name.
        Dim sMasterObject As String

        ' The result starts as "", which means no restriction, and stays so on each early exit
        ' that arrives without an error.
        lsSQL = ""
        UserID = ""

        lsCategory = ""
        lsExpression1 = ""
        lsIDsMasterList = ""
        lsFieldName = ""

        lsFromClause = ""
        lsWhereClause = ""

        sMasterObject = ""

1:      GetTableFilter = ""

        ' Filtering goes ahead when either CHECKRIGHTS or STRONGSECURITY is on; the GoTo Err0
        ' jumps below carry no error, while real failures arrive with Err.Number set.
        On Error GoTo Err0

2:      If Not CBool(SAFConnect.Parent.Attributes(SAFServerAttributeEnum.SAFSERV_CHECKRIGHTS)) Then
3:          If Not CBool(SAFConnect.Parent.Attributes(SAFServerAttributeEnum.SAFSERV_STRONGSECURITY)) Then
4:              GoTo Err0
5:          End If
6:      End If

7:      UserID = SAFConnect.UserID.ToString()
8:      rsd = ParamsObject(SAFConnect.Parent.TableInfos, SAFType)

9:      sMasterObject = SAFType

10:     If rsd.Exists("SecCategory") AndAlso Not ParamsValue(rsd, "SecCategory") Is Nothing Then
11:         lsCategory = CStr(ParamsValue(rsd, "SecCategory"))
12:         If rsd.Exists("SecObject") AndAlso Not ParamsValue(rsd, "SecObject") Is Nothing Then
13:             sMasterObject = CStr(ParamsValue(rsd, "SecObject"))
14:             If sMasterObject <> SAFType Then
15:                 llExistenFilter = True
16:                 If sMasterObject = "WRPerson" OrElse sMasterObject = "ERPerson" Then
17:                     lsFieldName = "IDWRPerson"
18:                 Else
19:                     lsFieldName = "ID" & sMasterObject
20:                 End If
21:             End If
22:         End If

23:     ElseIf CBool(ParamsValue(rsd, "isDocument")) Then
24:         lsCategory = "DOCUMENT"
25:     ElseIf CBool(ParamsValue(rsd, "isRegister")) Then
26:         lsCategory = "REGISTER"
27:     ElseIf CBool(ParamsValue(rsd, "isReport")) Then
28:         lsCategory = "REPORT"
29:     ElseIf CBool(ParamsValue(rsd, "CanAdminister")) Then
30:         lsCategory = "XTABLES"
31:     Else
32:         GoTo Err0
33:     End If

34:     lsSQL = "select fcondition from safurights where idsafuser = " & UserID & " and objectname = N'" & Replace(sMasterObject, "'", "''") & "' and category = N'" & Replace(lsCategory, "'", "''") & "' and fieldname = '' and factive <> 0"
35:     rs = SAFConnect.Parent.InitObject(lsSQL, "", "", "", SAFRecordSetType.SAFRST_SPECIAL)
36:     If rs Is Nothing Then
37:         lsSQL = "select fcondition from safurights where idsafuser = " & UserID & " and objectname = N'" & Replace(sMasterObject, "'", "''") & "' and category = N'" & Replace(lsCategory, "'", "''") & "' and factive <> 0"
38:         rs = SAFConnect.Parent.InitObject(lsSQL, "", "", "", SAFRecordSetType.SAFRST_NORMAL)
39:     End If

40:     If rs Is Nothing Then
        Else
41:         If rs.Count Then

42:             lsExpression1 = Trim(rs.Field("FCondition"))
43:             rs = Nothing

44:             If lsExpression1 = "" Then
45:             Else

                    'UserID
47:                 lsExpression1 = Replace(lsExpression1, "#UID", UserID)

                    'Final se&a uma condição de exclusão de regs.
48:                 If Left$(Trim(lsExpression1), 5) = "EXCL " Or Left$(Trim(lsExpression1), 5) = "EXCL(" Then
49:                     ExclusiveFilter = True
50:                 End If

51:                 If llExistenFilter Then
52:                     lsExpression1 = Replace(lsExpression1, "#.", "")
53:                     rs = SAFConnect.Parent.InitObject(sMasterObject, "", lsExpression1, "ID", SAFRecordSetType.SAFRST_NORMAL)
54:                     If rs.Count > 0 Then
55:                         ReDim IDsList(rs.Count - 1)
56:                         Do Until rs.EOF
57:                             IDsList(ci) = CStr(rs.Field("id"))
58:                             ci = ci + 1
59:                             rs.NextRec()
60:                         Loop

61:                         ci = 0
62:                         lsIDsMasterList = Join(IDsList, ",")
63:                         rs = Nothing
64:                     End If


                        ' With no master row the list is NULL, which no ID matches.
65:                     lsExpression1 = lsFieldName & " in(" & If(lsIDsMasterList = "", "NULL", lsIDsMasterList) & ")"
                        ' The master's IDs are used up here; IDListOnly lists the table's own IDs.
                        lsIDsMasterList = ""
66:                 End If

67:                 If IDListOnly = True Then
68:                     lsExpression1 = Replace(lsExpression1, "#.", "")
69:                     rs = SAFConnect.Parent.InitObject(SAFType, "", lsExpression1, "ID", SAFRecordSetType.SAFRST_NORMAL)
70:                     If rs.Count > 0 Then
71:                         ReDim IDsList(rs.Count - 1)
72:                         Do Until rs.EOF
73:                             IDsList(ci) = CStr(rs.Field("id"))
74:                             ci = ci + 1
75:                             rs.NextRec()
76:                         Loop
77:                         lsIDsMasterList = lsIDsMasterList & "," & Join(IDsList, ",")
78:                         rs = Nothing
79:                     End If
80:                     If Len(lsIDsMasterList) > 0 Then
81:                         lsIDsMasterList = Mid(lsIDsMasterList, 2)
82:                     End If
                        ' No permitted row gives "0", an ID no record has, not the empty "no restriction".
83:                     lsExpression1 = If(lsIDsMasterList = "", "0", lsIDsMasterList)
84:                 Else
85:                     If SubSelect = True Then
86:                         lsExpression1 = Replace(lsExpression1, "#.", "")
87:                         rs = SAFConnect.Parent.NewObject(SAFType)
88:                         rsd = SAFConnect.Parent.newISAFParams()

89:                         ParamsValue(rsd, "SelectQuery") = "<<<23>>>" & lsExpression1
90:                         ParamsValue(rsd, "LeftJoin") = True
91:                         lsExpression1 = CStr(rs.Execute("ParseFields", rsd, 0))

92:                         lsFromClause = CStr(ParamsValue(rsd, "From"))
93:                         lsWhereClause = CStr(ParamsValue(rsd, "Where"))

94:                         rs = Nothing

95:                         lsExpression1 = "SELECT A23.ID FROM " & lsFromClause & " WHERE " & If(Trim(lsExpression1) = "", lsWhereClause, lsExpression1)
96:                     Else
97:                         If Alias_Renamed = "" Then
98:                             lsExpression1 = Replace(lsExpression1, "#.", "")
99:                         Else
100:                            lsExpression1 = Replace(lsExpression1, "#.", Alias_Renamed & ".")
101:                        End If
102:                    End If
103:                End If
104:                GetTableFilter = lsExpression1
                End If
            End If
        End If
' Both the normal end and every GoTo Err0 land here; an exclusive filter that produced no text is
' also turned into "0".
Err0:
        ' After an error no record passes: "0" as an ID list, "1=0" as a condition.
        If Err.Number <> 0 Then GetTableFilter = If(IDListOnly Or SubSelect, "0", "1=0")
105:    If GetTableFilter = "" AndAlso ExclusiveFilter Then
106:        GetTableFilter = "0"
107:    End If
    End Function
	
End Module
