' Merges one record into another record of the same object type, then provides numeric helpers: a
' weighted check digit, rounding to decimals or powers of ten, an SQL date literal, a currency
' rate lookup and an amount conversion. AggrRec runs the merge. It checks the source and target,
' folds type-specific balance rows into the target with raw SQL, and sets the source's redirect
' attribute. It then calls ReplaceOptionLinks, optionally deletes the source, logs the merge and
' refreshes balances. Option Compare Text makes every string comparison here case-insensitive, so
' "GRARTICLE" and "GRArticle" match the same type. CurRate builds its query through SQLDate, and
' ConvertWithRates uses this module's Round.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Module SAFServFunctions

#Region "Aggregation Functions"

	''' <summary>
	''' Returns True only on reaching the end of the With block. When ObjID equals TargetID, nothing
	''' is changed and it still returns True. On failure it returns False and places the message in
	''' Params "ErrText".
	''' </summary>
	Function AggrRec(ByRef obj As ISAFObject, ByVal ObjID As Integer, ByRef Params As ISAFParams) As Boolean
		
		On Error GoTo ErrorHandler
		
		Dim ObjType As String = ""
		Dim ErrText As String = ""
		Dim codeSource As String = ""
		Dim codeTarget As String = ""
		Dim TargetID As Integer
		Dim TmpTableName As String = ""
		Dim ArticleFieldName As String = ""
        Dim StoreFieldName As String = ""
        Dim objTarget, oArticleObj As ISAFObject
        Dim oParams As ISAFParams
		
		With obj
			' ErrText is preset with the generic message. Any jump to ErrorHandler before it is
			' cleared at the end, including a runtime error caught by On Error, therefore reports
			' a failure to the caller.
			ErrText = .SAFConnect.Parent.Translate("Err_AggrRec")
			
			TargetID = Params.ParamsValue("TargetID")
			
			If obj Is Nothing Or ObjID = 0 Or TargetID = 0 Then GoTo ErrorHandler
			
			If ObjID <> TargetID Then
				
				' Find positions obj on the source record, so every later .Field read on obj comes
				' from the source.
				If Not .Find("ID = " & ObjID) Then
					ErrText = ErrText & " - " & .SAFConnect.Parent.Translate("Err_TargetNotFound")
					GoTo ErrorHandler
				End If
				
				' The type name is used directly as a table name and as the "ID" & type column
				' naming pattern in the SQL below.
				ObjType = .Attributes(ISAFObjectAttributeEnum.coTypeName)
				
                objTarget = .SAFConnect.Parent.InitObject(ObjType, "", "ID = " & TargetID)
                ' A missing target stops here, before any source data is moved or deleted.
                If objTarget Is Nothing OrElse objTarget.EOF Then
                    GoTo ErrorHandler
                End If

                ' May not be aggregated if different unit IDs (for Articles only)
                If ObjType = "GRARTICLE" Then
                    If Not objTarget.EOF Then
                        ' Units are compared as integers and quantity types as strings. Either
                        ' mismatch aborts before the GRArtCompletion delete, so nothing is
                        ' changed.
                        If CInt(objTarget.Field("IDGRUnit")) <> CInt(.Field("IDGRUnit")) Then
                            ErrText = ErrText & " - " & .SAFConnect.Parent.Translate("Err_DiffUnits")
                            GoTo ErrorHandler
                        End If
                        ' May not be aggregated if different quantity types (for Articles only)
                        If CStr(objTarget.Field("QuantityType")) <> CStr(.Field("QuantityType")) Then
                            ErrText = ErrText & " - " & .SAFConnect.Parent.Translate("Err_DiffType")
                            GoTo ErrorHandler
                        End If
                    End If

                    'Delete the GRArtCompletion from the source as they can not be aggregated through this function
                    .SAFConnect.ExecuteSQL("DELETE FROM GRArtCompletion WHERE IDGRArticle = " & ObjID)
                End If
				
				' May not be aggregated if different Categories
                If Right(ObjType, 3) = "Cat" And ObjType <> "CRCapitalAssetsCat" Then
                    ' Only types ending in "Cat" reach this check, apart from CRCapitalAssetsCat.
                    ' With a matching category, rows of the "<Type>Rel" table are re-pointed. For
                    ' example, GRArticleCat updates IDGRArticleCat in GRArticleCatRel from the
                    ' source ID to the target ID.
                    If Not objTarget.EOF Then
                        If CStr(objTarget.Field("Category")) <> CStr(.Field("Category")) Then
                            ErrText = ErrText & " - " & .SAFConnect.Parent.Translate("Err_DiffCategory")
                            GoTo ErrorHandler
                        Else
                            'Update the ID in the Object Categories Details object
                            .SAFConnect.ExecuteSQL("UPDATE " & ObjType & "Rel SET ID" & ObjType & "=" & CStr(objTarget.Field("ID")) & " WHERE ID" & ObjType & "=" & CStr(.Field("ID")), SQLExecuteEnum.sqlExecuteExec)
                        End If
                    End If
				End If
				
                'Replace Balance Links for GRArticle or DRStore
                If ObjType = "GRArticle" Or ObjType = "DRStore" Then
                    ' For stores the two key roles swap: IDDRStore is the key being merged, and
                    ' rows are grouped per article instead of per store.
                    If ObjType = "GRArticle" Then
                        ArticleFieldName = "IDGRArticle"
                        StoreFieldName = "IDDRStore"
                    Else
                        ArticleFieldName = "IDDRStore"
                        StoreFieldName = "IDGRArticle"
                    End If

                    ' Randomize and Rnd give a suffix from 1 to 10000, so concurrent merges are
                    ' unlikely to pick the same temporary table name.
                    Randomize()
                    TmpTableName = "TmpDBalanceStore" & Int((10000 * Rnd()) + 1)
                    'PB 771
                    .SAFConnect.ExecuteSQL("SELECT DocDate, " & StoreFieldName & ", Sum(DebitQFlow) AS DQ, Sum(CreditQFlow) AS CQ, Sum(DebitFlowBase) AS DFB, Sum(CreditFlowBase) AS CFB, Sum(DebitFlowRef) AS DFR, Sum(CreditFlowRef) AS CFR INTO " & TmpTableName & " FROM DBalanceStore WHERE " & ArticleFieldName & " = " & ObjID & " GROUP BY DocDate, " & StoreFieldName)
                    ' Adds the source's summed flows onto target rows that already exist for the
                    ' same DocDate and other key. This must run before the re-keying below, or the
                    ' re-keyed rows would receive the source sums a second time.
                    .SAFConnect.ExecuteSQL("UPDATE A SET DebitQFlow = A.DebitQFlow + B.DQ, CreditQFlow = A.CreditQFlow + B.CQ, DebitFlowBase = A.DebitFlowBase + B.DFB, CreditFlowBase = A.CreditFlowBase + B.CFB, DebitFlowRef = A.DebitFlowRef + B.DFR, CreditFlowRef = A.CreditFlowRef + B.CFR FROM DBalanceStore A INNER JOIN " & TmpTableName & " B ON A." & StoreFieldName & " = B." & StoreFieldName & " WHERE A.DocDate = B.DocDate AND A." & ArticleFieldName & " = " & TargetID)
                    ' Source rows with no target counterpart are moved to the target. For example,
                    ' a source row for store 6 with no target row for that store and date simply
                    ' becomes a target row.
                    .SAFConnect.ExecuteSQL("UPDATE A SET " & ArticleFieldName & " = " & TargetID & " FROM DBalanceStore A  WHERE A." & ArticleFieldName & " = " & ObjID & " AND Not Exists (SELECT * FROM DBalanceStore X WHERE A.DocDate = X.DocDate AND X." & StoreFieldName & " = A." & StoreFieldName & " AND X." & ArticleFieldName & " = " & TargetID & ")")
                    ' Only source rows whose amounts were already added at the first UPDATE
                    ' remain, so deleting them loses no flow.
                    .SAFConnect.ExecuteSQL("DELETE FROM DBalanceStore WHERE " & ArticleFieldName & " = " & ObjID)
                    'Drop the temp table that was created for PB 771
                    If Trim(TmpTableName) <> "" Then
                        .SAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & TmpTableName & "', N'U') IS NOT NULL DROP TABLE " & TmpTableName)
                    End If
                    'UPD Start 2685 17.04.2012
                    If CStr(.SAFConnect.Execute("BalanceMode")) <> "IndexedView" Then
                        ' When BalanceMode is anything other than "IndexedView", the source's
                        ' current-balance rows are removed here. The Update_DCurBalance call after
                        ' the redirect refreshes the target.
                        .SAFConnect.ExecuteSQL("DELETE FROM DCurBalanceStore WHERE " & ArticleFieldName & " = " & ObjID)
                    End If
                    'UPD End 2685
                ElseIf ObjType = "DRPosition" Then
                    ' For positions only the current-balance rows of the source are removed, and
                    ' only on MSSQL.
                    .SAFConnect.ExecuteSQL("delete from DCurPosBalance where IDDRPosition=" & ObjID, SQLExecuteEnum.sqlExecuteMSSQLOnly)
                ElseIf ObjType = "GRBankAccount" Or ObjType = "VRCashDesk" Then
                    ' Here TmpTableName holds a real balance table. The cleanup in ErrorHandler
                    ' matches only names starting with "TmpDBalanceStore", so this table is never
                    ' dropped.
                    If ObjType = "GRBankAccount" Then
                        TmpTableName = "VBalanceBank"
                    Else
                        TmpTableName = "VBalanceCash"
                    End If

                    ' A self-join adds the source flows onto the target rows with the same DocDate
                    ' and currency. It runs before the INSERT so that copied rows are not counted
                    ' twice.
                    .SAFConnect.ExecuteSQL("UPDATE A SET DebitFlow = A.DebitFlow + B.DebitFlow, DebitFlowBase = A.DebitFlowBase + B.DebitFlowBase, DebitFlowRef = A.DebitFlowRef + B.DebitFlowRef, CreditFlow = A.CreditFlow + B.CreditFlow, CreditFlowBase = A.CreditFlowBase + B.CreditFlowBase, CreditFlowRef = A.CreditFlowRef + B.CreditFlowRef FROM " & TmpTableName & " A INNER JOIN " & TmpTableName & " B ON A.IDGRCurrency = B.IDGRCurrency WHERE A.DocDate = B.DocDate AND A.ID" & ObjType & " = " & TargetID & " AND B.ID" & ObjType & " = " & ObjID)
                    ' Source date/currency rows that have no target row are copied under the
                    ' target ID, and the following DELETE then removes every source row.
                    .SAFConnect.ExecuteSQL("INSERT INTO " & TmpTableName & " (DocDate, DebitFlow, DebitFlowBase, DebitFlowRef, CreditFlow, CreditFlowBase, CreditFlowRef, IDGRCurrency, ID" & ObjType & ") SELECT A.DocDate, A.DebitFlow, A.DebitFlowBase, A.DebitFlowRef, A.CreditFlow, A.CreditFlowBase, A.CreditFlowRef, A.IDGRCurrency, " & TargetID & " FROM " & TmpTableName & " A WHERE A.ID" & ObjType & " = " & ObjID & " AND Not Exists (SELECT * FROM " & TmpTableName & " X WHERE X.DocDate = A.DocDate AND X.IDGRCurrency = A.IDGRCurrency AND X.ID" & ObjType & " = " & TargetID & ")", SQLExecuteEnum.sqlExecuteExec)
                    .SAFConnect.ExecuteSQL("DELETE FROM " & TmpTableName & " WHERE ID" & ObjType & " = " & ObjID)
                End If
				
				' The target record's code fills the "into:" part of the log text.
				codeTarget = objTarget.Field("code")
				' The target's code has already been read into codeTarget for the log text, so the
				' object can be released here.
				objTarget = Nothing
				
				' Setting coObjRedirect hands the remaining relinking to the object layer. That
				' layer reports failure through coObjErrDescription, which is read back on the
				' next line.
				.Attributes(ISAFObjectAttributeEnum.coObjRedirect) = TargetID
				ErrText = .Attributes(ISAFObjectAttributeEnum.coObjErrDescription)
				' A non-empty description replaces the generic message and aborts before option
				' links, deletion or logging.
				If ErrText <> "" Then
					GoTo ErrorHandler
				Else
                    'UPD Start 17.10.2019 wrong parameters pass
                    If Not ReplaceOptionLinks(.SAFConnect, ObjType, ObjID, TargetID) Then GoTo ErrorHandler
                    'UPD End 17.10.2019 wrong parameters pass
                    codeSource = .Field("code")

					'Delete source object if specified in parameters
					If Params.ParamsValue("Delete") Then .SAFConnect.ExecuteSQL("DELETE FROM " & ObjType & " WHERE ID=" & ObjID)
					
					' The log entry is written only when GetAudit returns 16, the same value
					' passed as its last argument.
					If .SAFConnect.GetAudit(0, "REGISTER", ObjType, 0, 16) = 16 Then
						.SAFConnect.WriteLog(LogActionEnum.logEventAggregate, ObjType, ObjID, ObjType & " Aggregated/Deleted (into: " & codeTarget & ")", codeSource)
                    End If

                    'Update the currency balance for Articles and Stores
                    If ObjType = "GRArticle" Or ObjType = "DRStore" Then
                        ' The current balance is refreshed for the target ID, keyed by the same
                        ' field that was merged above.
                        oParams = .SAFConnect.Parent.newISAFParams
                        oParams.ParamsValue("FieldName") = ArticleFieldName 'PB 771
                        oParams.ParamsValue("FieldValue") = TargetID
                        .SAFConnect.Execute("Update_DCurBalance", oParams)
                        oParams = Nothing

                        ' CountCost always runs on a GRArticle object. For an article merge it is
                        ' limited by ID to the target; for a store merge it is given an empty
                        ' Filter.
                        oParams = .SAFConnect.Parent.newISAFParams
                        If ObjType = "GRArticle" Then
                            oParams.ParamsValue("ID", "1") = TargetID
                        Else
                            oParams.ParamsValue("Filter") = ""
                        End If
                        oArticleObj = .SAFConnect.Parent.NewObject("GRArticle")
                        oArticleObj.Execute("CountCost", oParams)
                        oParams = Nothing
                        oArticleObj = Nothing
                    End If
                End If
			End If
			
			' Clearing ErrText marks success, so the handler below writes nothing to Params.
			ErrText = ""
			
			AggrRec = True
		End With
		
' Reached both by falling through on success and by jumps on failure. Resume Next keeps the
' cleanup from raising a second error.
ErrorHandler: 
		On Error Resume Next
		
		' Only failures report ErrText. The temporary balance table is dropped here because a
		' failed statement would have skipped the normal drop.
		If ErrText <> "" Then
			Params.ParamsValue("ErrText") = ErrText
			' A failed statement skipped the drop above; the table would block a later run.
			If TmpTableName Like "TmpDBalanceStore*" Then obj.SAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & TmpTableName & "', N'U') IS NOT NULL DROP TABLE " & TmpTableName)
		End If
        objTarget = Nothing
        Exit Function

	End Function

    ''' <summary>
    ''' Returns False without touching the database when TableName is blank or ID is 0, or when any
    ''' statement fails. It returns True only after ResetOptions has run.
    ''' </summary>
    Function ReplaceOptionLinks(ByRef SAFConnect As ISAFConnect, ByVal TableName As String, ByVal ID As Integer, Optional ByVal newID As Integer = 0) As Boolean
        'updates the user options of the option list
        'if option fits then values are updated with link to newID
        '@SAFConnect (in) ISAFConnect  - connection
        '@TableName (in) string       - to which objects options fit path to column names
        '@ID        (in) Integer      - reference object identifier
        '@newID     (in) Integer      - new target object identifier
        On Error GoTo exit_

        If Trim(TableName) = "" Or ID = 0 Then
            Exit Function
        End If

        ' Matches user options whose option-list entry is of Type 'ID' for this table and whose
        ' stored text equals the old ID. For example, ID 42 with newID 57 rewrites '42' to 57,
        ' while newID 0 stores ''. Quotes in TableName are doubled before being embedded.
        SAFConnect.ExecuteSQL("UPDATE O " _
                            & " SET OptValue=" & If(newID = 0, "''", CStr(newID)) _
                            & " FROM SAFUserOption O, SAFOptionList L" _
                            & " WHERE O.Category=L.Category AND O.Name=L.Name" _
                            & " AND O.OptValue='" & ID & "'" _
                            & " AND L.TableName='" & Replace(Trim(TableName), "'", "''") & "' AND L.Type='ID'", SQLExecuteEnum.sqlExecuteExec)

        ' ResetOptions follows the update so that the changed option values take effect.
        SAFConnect.Execute("ResetOptions")
        ReplaceOptionLinks = True
exit_:
    End Function

    ''' <summary>
    ''' Replaces the last character of a digit string with a computed check digit. Walking left from
    ''' the second-to-last character, weights cycle 7, 3, 1. For "1230": 3×7 + 2×3 + 1×1 = 28, 10 −
    ''' 8 = 2, giving "1232". A result of 10 keeps only "0", and a one-character input becomes "0".
    ''' </summary>
    Function SetTargetFigure(ByVal SourceString As String) As String
		
		Dim SourceLength As Integer
		Dim i As Integer
		Dim CheckSum As Integer
		Dim CheckDigit As Integer
		
		SourceLength = Len(SourceString)
		
		CheckSum = 0
		For i = 1 To SourceLength - 1
			If i Mod 3 = 0 Then
				CheckSum = CheckSum + Vb6Format(Mid(SourceString, SourceLength - i, 1), "0")
			ElseIf i Mod 3 = 2 Then 
				CheckSum = CheckSum + 3 * Vb6Format(Mid(SourceString, SourceLength - i, 1), "0")
			Else
				CheckSum = CheckSum + 7 * Vb6Format(Mid(SourceString, SourceLength - i, 1), "0")
			End If
		Next i
		
		CheckDigit = 10 - (CheckSum Mod 10)
		
		SetTargetFigure = Mid(SourceString, 1, SourceLength - 1) & Right(CStr(CheckDigit), 1)
		
	End Function
	
	''' <summary>
	''' Returns a string in both branches. A positive tPos formats to that many decimals, so (2.5,
	''' 2) gives "2.50". Otherwise the value is rounded to a multiple of 10^|tPos|.
	''' </summary>
	Function Round(ByVal tInVal As Object, Optional ByVal tPos As Integer = 0) As Object

        ' input value
        ' position of decimal point
		
		Dim tFormat As String = ""
		Dim i As Integer
		
		If tPos > 0 Then
            tFormat = "0." & New String("0", tPos)
            Round = Vb6Format(tInVal, tFormat)
		Else
			Dim tResult As Object
			Dim tDivider As Double = 0.1
			' The loop runs |tPos|+1 times from 0.1, so tDivider is 10^|tPos|. For example, 1234.5
			' with tPos −2 becomes 12.345, then "12", then "1200"; tPos 0 gives divider 1.
			For i = 0 To System.Math.Abs(tPos)
				tDivider = tDivider * 10
			Next i
            tResult = CDec(tInVal) / tDivider
			tResult = Vb6Format(tResult, "0")
            Round = Trim(CDec(tResult) * tDivider)
        End If

    End Function

    ''' <summary>
    ''' Same arithmetic as Round, except that EURMode forces two decimals whatever RoundPos is.
    ''' </summary>
    Function TSDRound(ByVal EURMode As Boolean, ByVal InVal As Object, Optional ByVal RoundPos As Integer = 0) As Object
        ' Purpose : This function will round values according to the logic used in tsd
        Dim tFormat As String = ""
        Dim i As Integer
        Dim tResult As Object
        Dim tDivider As Double

        If EURMode = True Then
            TSDRound = Vb6Format(InVal, "0.00")
        ElseIf RoundPos > 0 Then
            tFormat = "0." & New String("0", RoundPos)
            TSDRound = Vb6Format(InVal, tFormat)
        Else
            tDivider = 0.1
            For i = 0 To Math.Abs(RoundPos)
                tDivider = tDivider * 10
            Next i
            tResult = CDec(InVal) / tDivider
            tResult = Vb6Format(tResult, "0")
            TSDRound = Trim(CDec(tResult) * tDivider)
        End If

    End Function

    ''' <summary>
    ''' Produces a quoted literal such as 'yyyy-MM-ddTHH:mm:ss'. Without WithTime the time part is
    ''' always written as 00:00:00.
    ''' </summary>
    Function SQLDate(ByVal InDate As Object, Optional ByVal WithTime As Boolean = False, Optional ByVal MSSQLFormat As Boolean = False) As String
        'convert InDate to an ISO 8601 SQL date literal

        Dim tFormat As String = "\'yyyy\-MM\-dd\THH\:mm\:ss\'"

        ' Nothing becomes day number 0, and an ISAFParams argument is replaced by its default
        ' ParamsValue.
        If InDate Is Nothing Then
            InDate = 0
        ElseIf TypeOf InDate Is ISAFParams Then
            InDate = DirectCast(InDate, ISAFParams).ParamsValue
        End If
        ' A number that is not already a date is read as an OLE Automation day count.
        If Not IsDate(InDate) AndAlso IsNumeric(InDate) Then
            InDate = Date.FromOADate(CDbl(InDate))
        ElseIf IsDate(InDate) Then
            ' A Date whose binary value is 0 is rebuilt through its OLE Automation value. It then
            ' formats as the same day as input 0.
            If CDate(InDate).ToBinary = 0 Then
                InDate = Date.FromOADate(CDate(InDate).ToOADate)
            End If
        End If

        If Not WithTime Then
            tFormat = "\'yyyy\-MM\-dd\T00\:00\:00\'"
        End If

        Return CDate(InDate).ToString(tFormat)

    End Function

    ''' <summary>
    ''' Returns 0 for an unknown currency and FixedRate otherwise. A GRCurValue rate replaces
    ''' FixedRate only when DivThreshold is non-zero, a date other than the day-zero literal is
    ''' given, and a row exists for exactly that day.
    ''' </summary>
    Public Function CurRate(ByVal mSAFConnect As ISAFConnect, ByVal curID As Integer, Optional ByVal RateDate As Date = #12:00:00 AM#) As Double
        'returns the conversion rate of the selected currency for a selected date
        'UPD Start 25.03.2019 DivThreshold update
        Dim tObject As ISAFObject, tObject1 As ISAFObject
        Dim tRate As Double = 0.0

        tObject = mSAFConnect.Parent.InitObject("SELECT DivThreshold, FixedRate FROM GRCurrency WHERE ID = " & curID)
        With tObject
            If Not .EOF Then
                tRate = .Field("FixedRate")
                If RateDate <> #12/30/1899# AndAlso CDec(.Field("DivThresHold")) <> 0 Then
                    ' SQLDate is called without time, so ChangeDate must match the day at
                    ' midnight.
                    tObject1 = mSAFConnect.Parent.InitObject("SELECT ConversionRate FROM GRCurValue WHERE IDGRCurrency = " & curID & " AND ChangeDate = " & SQLDate(RateDate))
                    With tObject1
                        If Not .EOF Then
                            tRate = .Field("ConversionRate")
                        End If
                    End With
                    tObject1 = Nothing
                End If
            End If
        End With
        tObject = Nothing
        Return tRate
        'UPD End 25.03.2019 DivThreshold update
    End Function

    Function ConvertWithRates(ByVal Amount As Decimal, ByVal Rate1 As Double, Optional ByVal Rate2 As Double = 0.0, Optional ByVal RefAmount As Boolean = False, Optional ByVal IsTriangulation As Boolean = False) As Decimal
        Dim w As Double
        Dim NewAmount As Decimal

        ' A zero Rate1 is treated as 1, so the amount passes through unchanged instead of becoming
        ' zero.
        If Rate1 = 0 Then Rate1 = 1    '***770

        If Rate2 = 0 Then
            'Direct rates
            w = CDbl(Amount) * Rate1
        Else
            'Triangulation
            w = CDbl(Amount) * Rate1
            ' Rate2 divides only when RefAmount is set. With Rate2 non-zero and RefAmount False,
            ' the result equals the direct conversion.
            If RefAmount = True Then
                w = w / Rate2
            End If
        End If
        ' Multiplication happens in Double; this line brings the value back to Decimal before
        ' rounding.
        NewAmount = CDec(w / 100) * CDec(100)

        ' This module's Round returns a two-decimal string, which is converted back to Decimal.
        ' For example, 10 at rate 1.95583 gives 19.5583, which becomes 19.56.
        NewAmount = Round(NewAmount, 2) '***771
        ConvertWithRates = NewAmount

    End Function

#End Region

End Module
