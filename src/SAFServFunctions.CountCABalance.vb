' Computes the state of one capital asset as of a document date by replaying its register rows
' from CADocRow month by month. It first resolves the cut-off date and finds the last depreciation
' date. It then builds one ordered query that starts either from a totals row covering everything
' up to that date or from the asset's first row. Walking that recordset, it accumulates costs and
' quantities by document type and closes each calendar month with a monthly depreciation charge.
' It stops after the month holding the date and hands results back through ByRef parameters, with
' the return value reporting success.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Partial Public Module SAFServFunctions

    ''' <summary>
    ''' Returns True only when the walk completes. A missing connection, zero asset id, unresolved
    ''' date or any runtime error returns False and leaves every ByRef output as passed, because
    ''' they are written only at the end. The default DocDate equals Date.FromOADate(0) and means
    ''' the date is taken from IDCADocRow. When IDCADocRow is given, that row and same-date rows
    ''' with larger ids are left out, so the result is the balance just before it.
    ''' </summary>
    Public Function CountCABalance(ByVal SAFConnect As ISAFConnect, ByVal IDCRCapitalAssets As Integer, Optional ByVal IDCADocRow As Integer = 0, Optional ByVal DocDate As Date = #12/30/1899#, Optional ByRef BasicCost As Decimal = 0, Optional ByRef BasicCostRef As Decimal = 0, Optional ByRef DepreciatedCost As Decimal = 0, Optional ByRef DepreciatedCostRef As Decimal = 0, Optional ByRef DepreciationRate As Double = 0, Optional ByRef DepreciationAmount As Decimal = 0, Optional ByRef DepreciationAmountRef As Decimal = 0, Optional ByRef Quantity As Double = 0, Optional ByRef IDCALastRegRow As Integer = 0) As Boolean

        Dim rsQuery As ISAFObject
        Dim sSQL As String, sWith As String
        Dim LastDate As Date, NowMonthBegin As Date, NextMonthBegin As Date, BeginOfYearDate As Date
        Dim MinLastDate As Date, MaxLastDate As Date
        Dim Begin As Boolean, Finished As Boolean
        Dim BasicCostSum As Decimal, BasicCostRefSum As Decimal
        Dim DocRow As Integer, Rate As Double, NextRate As Double
        Dim BQuantity As Double, CQuantity As Double, BasicCostC As Decimal, BasicCostRefC As Decimal

        ' DeprecAmount and DeprecAmountRef hold the charge of the month being closed; they keep a
        ' value past the loop only for the month that contains DocDate.
        Dim DepreciatedCostSum As Decimal, DepreciatedCostRefSum As Decimal, DeprecAmount, DeprecAmountRef As Decimal
        Dim DepreciatedCostC As Decimal, DepreciatedCostRefC As Decimal

        sSQL = ""
        sWith = ""
        On Error GoTo ErrorHandler
        If SAFConnect Is Nothing Then Exit Function
        If IDCRCapitalAssets = 0 Then Exit Function
        ' The hint is appended after table names only for SQL Server; other database types get an
        ' empty string there.
        If SAFConnect.DBType = DBTypeEnum.dbSQLServer Then
            sWith = " with (nolock) "
        End If
        If DocDate = Date.FromOADate(0) Then
            If IDCADocRow <> 0 Then
                sSQL = "select docdate from cadocrow" & sWith & " where id=" & IDCADocRow
                rsQuery = SAFConnect.Parent.InitObject(sSQL, "", "", "", SAFRecordSetType.dbSnapshot)
                DocDate = CDate(rsQuery.Field("docdate"))
                rsQuery = Nothing
            End If
        End If
        ' A date still at its default means neither argument supplied one.
        If DocDate = Date.FromOADate(0) Then Exit Function
        'определяем последнюю дату амортизации
        sSQL = "select max(docdate) as amortdate from cadocrow" & sWith & " where docname='CDAmortizing' and docdate<" & SQLDate(DocDate, False, False)
        ' The maximum covers depreciation rows of every asset, not just this one, and is strictly
        ' before DocDate, so a depreciation run dated DocDate itself is not treated as done.
        rsQuery = SAFConnect.Parent.InitObject(sSQL, "", "", "", SAFRecordSetType.dbSnapshot)
        LastDate = CDate(rsQuery.Field("amortdate"))
        rsQuery = Nothing

        'begin of year cut
        rsQuery = SAFConnect.Parent.InitObject("SELECT AccYearBegin FROM BRAccountingYear ORDER BY AccYearBegin DESC", "", "", "", SAFRecordSetType.dbSnapshot)
        ' BeginOfYearDate ends up holding AccYearBegin from the later of the records reached by
        ' the first and second NextRec. With fewer records it keeps the Date default, which no
        ' LastDate is below, so the cut that follows has no effect.
        With rsQuery
            If .EOF = False Then
                .NextRec()
                If .EOF = False Then
                    BeginOfYearDate = CDate(.Field("AccYearBegin"))
                    .NextRec()
                    If .EOF = False Then
                        BeginOfYearDate = CDate(.Field("AccYearBegin"))
                    End If
                End If
            End If
        End With
        rsQuery = Nothing

        ' A last depreciation older than the year start is moved up to that start, but never past
        ' DocDate. Example: year start 1 Jan and DocDate 15 Feb give LastDate 1 Jan; DocDate 20
        ' Dec of the year before gives 20 Dec.
        If LastDate < BeginOfYearDate Then
            If BeginOfYearDate < DocDate Then
                LastDate = BeginOfYearDate
            Else
                LastDate = DocDate
            End If
        End If
        'определяем последнюю дату амортизации - конец
        If LastDate > Date.FromOADate(2) Then
            ' Derived table S collapses every row of the asset up to LastDate into one row
            ' labelled CDAmortizing. IDCADocRow is the latest receipt or movement, the real row it
            ' is joined to; RateID is the latest receipt, movement or rebuilding, whose rate is
            ' used. Movements add nothing, consumptions subtract, and depreciation rows subtract
            ' from depreciated cost only. With no rows by then, S is empty and the inner join
            ' drops it.
            sSQL = "( SELECT 'CDAmortizing' as DocName, " &
                   "(SELECT TOP 1 CR.ID FROM CADocRow CR" & sWith & " WHERE CR.DocDate <= " & SQLDate(LastDate, False, False) & " AND CR.DocName IN ('CDReceipts', 'CDMovement')" & " AND CR.IDCRCapitalAssets=" & IDCRCapitalAssets & " ORDER BY CR.DocDate DESC, CR.ID DESC) as IDCADocRow, " &
                   "(SELECT TOP 1 CR.ID FROM CADocRow CR" & sWith & " WHERE CR.DocDate <= " & SQLDate(LastDate, False, False) & " AND CR.DocName IN ('CDReceipts', 'CDMovement', 'CDRebuilding')" & " AND CR.IDCRCapitalAssets=" & IDCRCapitalAssets & " ORDER BY CR.DocDate DESC, CR.ID DESC) as RateID, " &
                   "R.IDCRCapitalAssets, " &
                   "Sum(case R.DocName when 'CDMovement' then 0 when 'CDConsumption' then -R.Quantity else R.Quantity end) as Quantity, " &
                   "Sum(case R.DocName when 'CDMovement' then 0 when 'CDConsumption' then -R.BaseQuantity else R.BaseQuantity end) as BaseQuantity, " &
                   "Sum(case R.DocName when 'CDMovement' then 0 when 'CDConsumption' then -R.BasicCost else R.BasicCost end) as BasicCost, " &
                   "Sum(case R.DocName when 'CDMovement' then 0 when 'CDConsumption' then -R.BasicCostRef else R.BasicCostRef end) as BasicCostRef, " &
                   "Sum(case R.DocName when 'CDMovement' then 0 when 'CDAmortizing' then -R.DepreciatedCost when 'CDConsumption' then -R.DepreciatedCost else R.DepreciatedCost end) as DepreciatedCost, " &
                   "Sum(case R.DocName when 'CDMovement' then 0 when 'CDAmortizing' then -R.DepreciatedCostRef when 'CDConsumption' then -R.DepreciatedCostRef else R.DepreciatedCostRef end) as DepreciatedCostRef " &
                   "FROM CADocRow R " + sWith &
                   " WHERE R.DocDate <= " & SQLDate(LastDate, False, False) & " AND R.IDCRCapitalAssets=" & IDCRCapitalAssets &
                   " GROUP BY R.IDCRCapitalAssets" &
                   ")"
        End If
        If IDCADocRow = 0 Then
            If LastDate > Date.FromOADate(2) Then
                ' The totals row comes first, then the asset's rows after LastDate up to DocDate,
                ' leaving out depreciation rows dated exactly DocDate. The zeros pad the union to
                ' the totals row's extra columns. The totals row rides on a real row dated no
                ' later than LastDate, so date and id ordering puts it first.
                sSQL = "SELECT Y.* FROM " &
                    "(SELECT X.*, S.DocName AS DName, R2.DepreciationRate AS DRate, S.Quantity AS CQ, " &
                    "S.BaseQuantity AS BQ, S.BasicCost AS BasicCostB, S.BasicCostRef AS BasicCostR, " &
                    "S.DepreciatedCost AS DepreciatedCostB, S.DepreciatedCostRef AS DepreciatedCostR " &
                    "FROM (CADocRow X " + sWith + " INNER JOIN " &
                    sSQL & " S ON S.IDCADocRow = X.ID) inner join cadocrow R2 on R2.id=S.RateID " &
                    " union all " &
                    "select r.*, r.docname as DName, r.depreciationrate as DRate, 0, 0, 0, 0, 0, 0 from cadocrow r" & sWith &
                    " where r.idcrcapitalassets=" & IDCRCapitalAssets &
                    " and r.docdate>" & SQLDate(LastDate, False, False) &
                    " and (r.docdate<" & SQLDate(DocDate, False, False) & " or r.docdate=" & SQLDate(DocDate, False, False) & " and r.docname<>'CDAmortizing')" &
                    ") y order by y.docdate, y.id"
            Else
                ' Without a prior depreciation, every row of the asset up to and including DocDate
                ' is read in date and id order.
                sSQL = "select r.*, r.docname as DName, r.depreciationrate as DRate from cadocrow r" & sWith &
                    " where r.idcrcapitalassets=" & IDCRCapitalAssets &
                    " and r.docdate<=" & SQLDate(DocDate, False, False) &
                    " order by r.docdate, r.id"
            End If
        Else
            If LastDate > Date.FromOADate(2) Then
                ' The document row itself is excluded, and on DocDate only rows with a smaller id
                ' are kept, giving the balance just before that row.
                sSQL = "SELECT Y.* FROM " &
                    "(SELECT X.*, S.DocName AS DName, R2.DepreciationRate AS DRate, S.Quantity AS CQ, " &
                    "S.BaseQuantity AS BQ, S.BasicCost AS BasicCostB, S.BasicCostRef AS BasicCostR, " &
                    "S.DepreciatedCost AS DepreciatedCostB, S.DepreciatedCostRef AS DepreciatedCostR " &
                    "FROM (CADocRow X" + sWith + " " &
                    " INNER JOIN " & sSQL & " S ON S.IDCADocRow = X.ID) inner join cadocrow R2 on R2.id=S.RateID " &
                    " union all " &
                    "select r.*, r.docname as DName, r.depreciationrate as DRate, 0, 0, 0, 0, 0, 0 from cadocrow r" & sWith &
                    " where r.idcrcapitalassets=" & IDCRCapitalAssets &
                    " and r.docdate>" & SQLDate(LastDate, False, False) &
                    " and (r.docdate<" & SQLDate(DocDate, False, False) & " and r.id<>" & IDCADocRow & " or r.docdate=" & SQLDate(DocDate, False, False) & " and r.id<" & IDCADocRow & ")" &
                    ") y order by y.docdate, y.id"
            Else
                sSQL = "select r.*, r.docname as DName, r.depreciationrate as DRate from cadocrow r" & sWith &
                    " where r.idcrcapitalassets=" & IDCRCapitalAssets &
                    " and (r.docdate<" & SQLDate(DocDate, False, False) & " and r.id<>" & IDCADocRow & " or r.docdate=" & SQLDate(DocDate, False, False) & " and r.id<" & IDCADocRow & ")" &
                    " order by r.docdate, r.id"
            End If
        End If

        rsQuery = SAFConnect.Parent.InitObject(sSQL, "", "", "", SAFRecordSetType.dbSnapshot)

        ' NowMonthBegin is the day after LastDate. Only months starting on or after it get a
        ' charge, since earlier months are already in the totals row.
        NowMonthBegin = DateAdd(DateInterval.Day, 1, LastDate)
        Begin = True


        With rsQuery
            ' The loop ends only when the recordset is exhausted and Begin is set again, which
            ' happens once the month containing DocDate is closed. An empty recordset skips the
            ' loop and returns zeros.
            Do Until .EOF And Begin

                ' MinLastDate is the date of the row waiting to be applied, MaxLastDate the first
                ' day of the open month, NextMonthBegin the first day of the month after. With the
                ' totals row and LastDate 31 Jan, they are 31 Jan, 1 Jan and 1 Feb. With a first
                ' row on 15 Mar, they are 15 Mar, 1 Mar and 1 Apr.
                If Begin Then
                    If CStr(.Field("DName")) = "CDAmortizing" Then
                        MinLastDate = Date.FromOADate(NowMonthBegin.ToOADate() - 1)
                        MaxLastDate = DateAdd(DateInterval.Month, -1, NowMonthBegin)

                    Else
                        MinLastDate = .Field("DocDate")
                        MaxLastDate = DateAdd(DateInterval.Day, -Day(MinLastDate) + 1, MinLastDate)
                    End If
                    ' The Sum values are the running balance; the C values are the base used for
                    ' the open month's charge.
                    BasicCostSum = 0
                    BasicCostRefSum = 0
                    DepreciatedCostSum = 0
                    DepreciatedCostRefSum = 0
                    CQuantity = 0
                    BQuantity = 0
                    BasicCostC = 0
                    BasicCostRefC = 0
                    DepreciatedCostC = 0
                    DepreciatedCostRefC = 0
                    NextMonthBegin = DateAdd(DateInterval.Month, 1, MaxLastDate)
                    Begin = False
                End If

                ' A row dated before NextMonthBegin belongs to the open month and is applied.
                ' Otherwise, or after the last row, the open month is closed and the window moves
                ' on a month without reading.
                If MinLastDate < NextMonthBegin And Finished = False Then

                    Select Case CStr(.Field("DName"))
                        ' The totals row replaces every accumulator with its sums, makes them the
                        ' charge base too, and takes the rate of the RateID row.
                        Case "CDAmortizing"
                            NextRate = CDbl(.Field("DRate"))
                            Rate = CDbl(.Field("DRate"))
                            BasicCostSum = CDec(.Field("BasicCostB"))
                            BasicCostRefSum = CDec(.Field("BasicCostR"))
                            DepreciatedCostSum = CDec(.Field("DepreciatedCostB"))
                            DepreciatedCostRefSum = CDec(.Field("DepreciatedCostR"))
                            CQuantity = CDbl(.Field("CQ"))
                            BQuantity = CDbl(.Field("BQ"))
                            BasicCostC = BasicCostSum
                            BasicCostRefC = BasicCostRefSum
                            DepreciatedCostC = DepreciatedCostSum
                            DepreciatedCostRefC = DepreciatedCostRefSum
                        ' Rows whose DepreciationBegin is "C" join the base and set the rate
                        ' within the month they fall in. Other rows reach the base and rate only
                        ' at month close, so their first charge comes the following month.
                        Case "CDReceipts", "CDRebuilding"
                            BasicCostSum = BasicCostSum + CDec(.Field("BasicCost"))
                            BasicCostRefSum = BasicCostRefSum + CDec(.Field("BasicCostRef"))
                            DepreciatedCostSum = DepreciatedCostSum + CDec(.Field("DepreciatedCost"))
                            DepreciatedCostRefSum = DepreciatedCostRefSum + CDec(.Field("DepreciatedCostRef"))
                            CQuantity = CQuantity + CDbl(.Field("Quantity"))
                            BQuantity = BQuantity + CDbl(.Field("BaseQuantity"))
                            If CStr(.Field("DepreciationBegin")) = "C" Then
                                BasicCostC = BasicCostC + CDec(.Field("BasicCost"))
                                BasicCostRefC = BasicCostRefC + CDec(.Field("BasicCostRef"))
                                DepreciatedCostC = DepreciatedCostC + CDec(.Field("DepreciatedCost"))
                                DepreciatedCostRefC = DepreciatedCostRefC + CDec(.Field("DepreciatedCostRef"))
                                NextRate = CDbl(.Field("DepreciationRate"))
                            End If
                            Rate = CDbl(.Field("DepreciationRate"))

                        ' Mirrors the receipt case with subtraction, including the same "C" rule
                        ' for the base and rate.
                        Case "CDConsumption"
                            BasicCostSum = BasicCostSum - CDec(.Field("BasicCost"))
                            BasicCostRefSum = BasicCostRefSum - CDec(.Field("BasicCostRef"))
                            DepreciatedCostSum = DepreciatedCostSum - CDec(.Field("DepreciatedCost"))
                            DepreciatedCostRefSum = DepreciatedCostRefSum - CDec(.Field("DepreciatedCostRef"))
                            CQuantity = CQuantity - CDec(.Field("Quantity"))
                            BQuantity = BQuantity - CDec(.Field("BaseQuantity"))
                            If CStr(.Field("DepreciationBegin")) = "C" Then
                                BasicCostC = BasicCostC - CDec(.Field("BasicCost"))
                                BasicCostRefC = BasicCostRefC - CDec(.Field("BasicCostRef"))
                                DepreciatedCostC = DepreciatedCostC - CDec(.Field("DepreciatedCost"))
                                DepreciatedCostRefC = DepreciatedCostRefC - CDec(.Field("DepreciatedCostRef"))
                                NextRate = CDbl(.Field("DepreciationRate"))
                            End If
                            Rate = CDbl(.Field("DepreciationRate"))

                        ' A movement changes only the rate, with the same timing rule as receipts.
                        Case "CDMovement"
                            If CStr(.Field("DepreciationBegin")) = "C" Then
                                NextRate = CDbl(.Field("DepreciationRate"))
                            End If
                            Rate = CDbl(.Field("DepreciationRate"))
                    End Select

                    ' Uses the stored DocName rather than DName, so the real receipt or movement
                    ' beneath the totals row also counts; the last such id reached is returned as
                    ' IDCALastRegRow.
                    Select Case CStr(.Field("DocName"))
                        Case "CDReceipts", "CDMovement"
                            DocRow = CInt(.Field("ID"))
                    End Select

                    .NextRec()
                    ' Finished stops further rows being applied, while the loop keeps closing
                    ' months until DocDate is passed.
                    If .EOF Then
                        Finished = True
                    Else
                        MinLastDate = CDate(.Field("DocDate"))
                    End If
                Else
                    ' Months starting before NowMonthBegin are already covered by the last
                    ' depreciation and get no charge.
                    If MaxLastDate >= NowMonthBegin Then
                        'deprec. amount before movements. 16.05.2006
                        If DepreciatedCostSum > 0 And DepreciatedCostC > 0 Then

                            ' The monthly charge is base times annual percent rate over 1200,
                            ' rounded to two places, then capped by the remaining balance and by
                            ' the base's depreciated cost. Example: base 12000 at rate 10 gives
                            ' 100.00; with only 60 remaining it becomes 60.
                            DeprecAmount = Round(CDbl(BasicCostC) * NextRate / 1200, 2)
                            If DeprecAmount > DepreciatedCostSum Then DeprecAmount = DepreciatedCostSum
                            If DeprecAmount > DepreciatedCostC Then DeprecAmount = DepreciatedCostC

                            ' Months ending by DocDate are written off the balance and the amount
                            ' cleared. For the month containing DocDate, the charge stays as the
                            ' reported amount and the balance is returned before it.
                            If DocDate >= NextMonthBegin Then
                                DepreciatedCostSum = DepreciatedCostSum - DeprecAmount
                                DeprecAmount = 0
                            End If
                        End If

                        ' The reference-currency charge uses the same rate and the same caps and
                        ' write-off rule on its own figures.
                        If DepreciatedCostRefSum > 0 And DepreciatedCostRefC > 0 Then
                            DeprecAmountRef = Round(CDbl(BasicCostRefC) * NextRate / 1200, 2)
                            If DeprecAmountRef > DepreciatedCostRefSum Then DeprecAmountRef = DepreciatedCostRefSum
                            If DeprecAmountRef > DepreciatedCostRefC Then DeprecAmountRef = DepreciatedCostRefC

                            If DocDate >= NextMonthBegin Then
                                DepreciatedCostRefSum = DepreciatedCostRefSum - DeprecAmountRef
                                DeprecAmountRef = 0
                            End If
                        End If
                    End If
                    ' The closing balance and the current rate become next month's base.
                    NextRate = Rate
                    BasicCostC = BasicCostSum
                    BasicCostRefC = BasicCostRefSum
                    DepreciatedCostC = DepreciatedCostSum
                    DepreciatedCostRefC = DepreciatedCostRefSum
                    MaxLastDate = NextMonthBegin
                    NextMonthBegin = DateAdd(DateInterval.Month, 1, NextMonthBegin)
                End If

                ' Once the window has moved past DocDate the walk is done; with all rows read,
                ' this ends the loop.
                If DocDate < MaxLastDate Then
                    Begin = True
                End If
            Loop
        End With

        rsQuery = Nothing

        ' Outputs are assigned only here, after a complete walk.
        BasicCost = BasicCostSum
        BasicCostRef = BasicCostRefSum
        DepreciatedCost = DepreciatedCostSum
        DepreciatedCostRef = DepreciatedCostRefSum
        DepreciationRate = Rate
        DepreciationAmount = DeprecAmount
        DepreciationAmountRef = DeprecAmountRef
        Quantity = CQuantity
        IDCALastRegRow = DocRow

        CountCABalance = True
        Exit Function

' Any runtime error lands here and returns False with the outputs untouched.
ErrorHandler:

    End Function

End Module
