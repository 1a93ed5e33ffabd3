' Helpers that compute a cash-desk balance, an article's cost, an article's stock balance and a
' customer's article price from the database through the SAF connection. CountCost reads the
' CostByStore option once and caches it in the two module fields until a caller asks for a reread.
' GetCompanyPrice walks a chain of price lists linked by IDFirst and uses CheckPriceListDate to
' move from a list that is not valid on the date to a later one in the chain. Option Compare Text
' makes the = and Like tests on article types case-insensitive, so "s" counts as "S".
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Partial Public Module SAFServFunctions

    ''' <summary>
    ''' Cached CostByStore option. When True, CountCost limits the average-cost queries to the given
    ''' store.
    ''' </summary>
    Private gUseStoreBalanceForCost As Boolean
    ''' <summary>
    ''' Set to True by every return of CountCost so the option is not read again. Passing
    ''' pResetOptions clears it and forces a fresh read.
    ''' </summary>
    Private gResetCostOptions As Boolean

    ''' <summary>
    ''' Runs the GetBalance action of a VBalanceCash object for one cash desk and date, and returns
    ''' the Balance output parameter. Returns 0 when Execute reports failure.
    ''' </summary>
    Public Function CountCashBalance(ByVal mSAFConnect As ISAFConnect, _
                                     ByVal IDVRCashDesk As Integer, _
                                     ByVal DocDate As Date) As Decimal
        Dim m_SAFParams As ISAFParams
        Dim m_SAFObject As ISAFObject


        CountCashBalance = 0

        With mSAFConnect.Parent
            m_SAFObject = .NewObject("VBalanceCash")
            m_SAFParams = mSAFConnect.Parent.newISAFParams()
        End With
        ParamsValue(m_SAFParams, "Date") = DocDate
        ParamsValue(m_SAFParams, "IDVRCashDesk") = IDVRCashDesk

        If m_SAFObject.Execute("GetBalance", m_SAFParams, 0) Then
            CountCashBalance = CDec(ParamsValue(m_SAFParams, "Balance"))
        End If
    End Function

    ''' <summary>
    ''' Returns an article's cost from one of three sources. Service articles ("S") use the Cost
    ''' column on the article. Price-list articles ("P…") with a store use a dated price from the
    ''' store's price-list chain. All other cases use the average value of the current stock
    ''' balance, optionally corrected by a document's outgoing rows. pIDGRPriceListUnit is set ByRef
    ''' only when a price-list row is found.
    ''' </summary>
    Public Function CountCost(ByVal pSAFConnect As ISAFConnect, _
                              ByVal pIDGRArticle As Integer, _
                              ByVal pIDDRStore As Integer, _
                              Optional ByVal pIDDoc As Integer = 0, _
                              Optional ByVal pResetOptions As Boolean = False, _
                              Optional ByVal pArticleType As String = "X", _
                              Optional ByRef pIDGRPriceListUnit As Integer = 0) As Object
        Dim m_Cost As Object
        Dim m_SQLStr As String
        Dim m_SelArticleType As String
        Dim m_SelDate As String
        Dim m_IDGRPriceList As Integer
        Dim m_SAFObject As ISAFObject


        m_SQLStr = ""
        m_SelArticleType = ""
        m_SelDate = ""
        m_Cost = 0

        ' Clearing the flag makes the next block reread the option, for example after the option
        ' was changed during the session.
        If pResetOptions Then gResetCostOptions = False

        If Not gResetCostOptions Then
            gUseStoreBalanceForCost = pSAFConnect.GetOption(0, "CostCounting", "CostByStore", 0)
        End If

        m_SelArticleType = pArticleType
        ' A forward-only read of the article. If the article is missing, the code falls through to
        ' the average-cost path regardless of pArticleType.
        m_SAFObject = pSAFConnect.Parent.InitObject("SELECT ArticleType, Cost FROM GRArticle WHERE ID = " & pIDGRArticle, , , , SAFRecordSetType.SAFRecordSetTypeForwardOnly)
        If Not m_SAFObject.EOF Then
            ' "X" is the marker for "take the type from the article". A caller-supplied type
            ' overrides the stored one.
            If m_SelArticleType = "X" Then m_SelArticleType = m_SAFObject.Field("ArticleType")
            If m_SelArticleType = "S" Then
                m_Cost = m_SAFObject.Field("Cost")
                m_SAFObject = Nothing
                gResetCostOptions = True
                CountCost = m_Cost
                Exit Function
            ElseIf pIDDRStore <> 0 And m_SelArticleType Like "P*" Then
                m_SAFObject = Nothing
                ' "PC" articles take the store's IDComplPriceList. Every other "P…" type takes the
                ' store's ordinary IDGRPriceList.
                If m_SelArticleType = "PC" Then
                    m_SAFObject = pSAFConnect.Parent.InitObject("SELECT IDComplPriceList AS IDGRPriceList FROM DRStore WHERE ID = " & pIDDRStore)
                Else
                    m_SAFObject = pSAFConnect.Parent.InitObject("SELECT IDGRPriceList FROM DRStore WHERE ID = " & pIDDRStore)
                End If
                m_IDGRPriceList = m_SAFObject.Field("IDGRPriceList")
                m_SAFObject = Nothing

                ' A nonzero document ID prices at the document's date. A missing document or no
                ' document uses today's date.
                If pIDDoc Then
                    m_SAFObject = pSAFConnect.Parent.InitObject("SELECT DocDate FROM GDocument WHERE ID = " & pIDDoc)
                    If m_SAFObject.EOF Then
                        m_SelDate = SQLDate(Today)
                    Else
                        m_SelDate = SQLDate(m_SAFObject.Field("DocDate"))
                    End If
                    m_SAFObject = Nothing
                Else
                    m_SelDate = SQLDate(Today)
                End If

                ' WB follows IDFirst up to five levels from the store's list, and sets ID_n to the
                ' list's ID only when the date lies inside its BeginDate..EndDate, where an
                ' EndDate before 1900 means open-ended. Each article row gets weight 1–4 for the
                ' first valid level it matches, otherwise 5, and C maps the minimum weight back to
                ' that chain list. Example: store list 10 is expired and its IDFirst 20 is valid,
                ' so rows in 20 get weight 2 and rows in 10 get 5; the minimum is 2 and the price
                ' comes from list 20.
                m_SAFObject = pSAFConnect.Parent.InitObject( _
                    "SELECT A.IDGRArticle, A.IDGRPriceList, A.IDGRUnit, A.Price FROM GRPriceListRel A, " & _
                    "(SELECT WA.IDGRArticle, Min(case WA.IDGRPriceList when WB.ID_1 then 1 when WB.ID_2 then 2 when WB.ID_3 then 3 when WB.ID_4 then 4 else 5 end) AS Weight FROM GRPriceListRel WA, " & _
                    "(SELECT case when " & m_SelDate & " >= WA1.BeginDate AND (" & m_SelDate & " <= WA1.EndDate OR Year(WA1.EndDate) < 1900) then WA1.ID else 0 end AS ID_1, " & _
                    "case when " & m_SelDate & " >= WA2.BeginDate AND (" & m_SelDate & " <= WA2.EndDate OR Year(WA2.EndDate) < 1900) then WA2.ID else 0 end AS ID_2, " & _
                    "case when " & m_SelDate & " >= WA3.BeginDate AND (" & m_SelDate & " <= WA3.EndDate OR Year(WA3.EndDate) < 1900) then WA3.ID else 0 end AS ID_3, " & _
                    "case when " & m_SelDate & " >= WA4.BeginDate AND (" & m_SelDate & " <= WA4.EndDate OR Year(WA4.EndDate) < 1900) then WA4.ID else 0 end AS ID_4, " & _
                    "case when " & m_SelDate & " >= WA5.BeginDate AND (" & m_SelDate & " <= WA5.EndDate OR Year(WA5.EndDate) < 1900) then WA5.ID else 0 end AS ID_5 " & _
                    "FROM GRPriceList WA1 LEFT JOIN GRPriceList WA2 ON WA1.IDFirst = WA2.ID LEFT JOIN GRPriceList WA3 ON WA2.IDFirst = WA3.ID LEFT JOIN GRPriceList WA4 ON WA3.IDFirst = WA4.ID LEFT JOIN GRPriceList WA5 ON WA4.IDFirst = WA5.ID " & _
                    "WHERE " & m_IDGRPriceList & " In (WA1.ID)) WB " & _
                    "WHERE WA.IDGRArticle = " & pIDGRArticle & " " & _
                    "GROUP BY WA.IDGRArticle) B, (SELECT A1.ID AS ID_1, A2.ID AS ID_2, A3.ID AS ID_3, A4.ID AS ID_4, A5.ID AS ID_5 FROM GRPriceList A1 LEFT JOIN GRPriceList A2 ON A1.IDFirst = A2.ID LEFT JOIN GRPriceList A3 ON A2.IDFirst = A3.ID LEFT JOIN GRPriceList A4 ON A3.IDFirst = A4.ID LEFT JOIN GRPriceList A5 ON A4.IDFirst = A5.ID " & _
                    "WHERE " & m_IDGRPriceList & " In (A1.ID)) C " & _
                    "WHERE A.IDGRArticle = B.IDGRArticle AND " & _
                    "(case B.Weight when 1 then C.ID_1 when 2 then C.ID_2 when 3 then C.ID_3 when 4 then C.ID_4 else C.ID_5 end) = A.IDGRPriceList")

                ' No matching row gives a cost of 0 and leaves pIDGRPriceListUnit untouched.
                If m_SAFObject.EOF Then
                    m_Cost = 0
                Else
                    pIDGRPriceListUnit = m_SAFObject.Field("IDGRUnit")
                    m_Cost = m_SAFObject.Field("Price")
                End If
                m_SAFObject = Nothing
                gResetCostOptions = True
                CountCost = m_Cost
                Exit Function
            End If
        End If
        m_SAFObject = Nothing

        ' The average cost is the total AmountBase divided by the total Quantity + RQuantity, with
        ' 0 when the quantity sum is 0. The store filter applies only when a store is given and
        ' the CostByStore option is on.
        If pIDDoc = 0 Then
            m_SQLStr = "SELECT (Case When IsNull(Sum(Quantity + RQuantity), 0) = 0 Then 0 Else IsNull(Sum(AmountBase), 0) / IsNull(Sum(Quantity + RQuantity), 0) End) AS Cost FROM DCurBalanceStore WHERE IDGRArticle = " & pIDGRArticle & _
                        If(pIDDRStore = 0 Or Not gUseStoreBalanceForCost, "", " AND IDDRStore = " & pIDDRStore)
        Else
            ' The same average, with the document's sending rows added back into both sums.
            ' Service articles and rows with DealState 'P' are excluded. Example: a balance of 10
            ' units worth 100 plus document rows sending 2 units costing 20 gives (100 + 20) / (10
            ' + 2) = 10.
            m_SQLStr = "SELECT (Case When IsNull(DC.Quantity + R.BaseQuantity, 0) = 0 Then 0 Else (DC.AmountBase + R.Cost) / (DC.Quantity + R.BaseQuantity) End) AS Cost " & _
                       "FROM (SELECT IsNull(Sum(Quantity + RQuantity), 0) AS Quantity, IsNull(Sum(AmountBase), 0) AS AmountBase " & _
                       "FROM DCurBalanceStore " & _
                       "WHERE IDGRArticle = " & pIDGRArticle & _
                       If(pIDDRStore = 0 Or Not gUseStoreBalanceForCost, "", " AND IDDRStore = " & pIDDRStore) & ") DC, " & _
                       "(SELECT IsNull(Sum(BaseQuantity), 0) AS BaseQuantity, IsNull(Sum(Cost), 0) AS Cost " & _
                       "FROM DDStoreDRow " & _
                       "WHERE ID = " & pIDDoc & " " & _
                       "AND IDGRArticle = " & pIDGRArticle & _
                       If(pIDDRStore = 0 Or Not gUseStoreBalanceForCost, " AND IDSenderStore Is Not Null ", " AND IDSenderStore = " & pIDDRStore) & _
                       " AND ArticleType <> 'S' " & _
                       "AND DealState <> 'P') R"
        End If

        m_SAFObject = pSAFConnect.Parent.InitObject(m_SQLStr, , , , SAFRecordSetType.SAFRecordSetTypeUpdatable)
        If Not m_SAFObject.EOF Then m_Cost = m_SAFObject.Field("Cost")
        m_SAFObject = Nothing
        ' Marks the option as read so later calls reuse gUseStoreBalanceForCost.
        gResetCostOptions = True
        CountCost = m_Cost
    End Function

    'Vrací rozpracované množství ve skladu.
    ' pIDDDStoreDRow - pokud je zadáno, tak se pomocí něj jak ubere, tak přičte vše co pro daný pohyb je rozpracované
    '                  (i u pohybu samotného). Tohle se hodí u registraci pohybu
    Public Function CountStockBalance(ByVal pSAFConnect As ISAFConnect, _
                                      ByVal pIDGRArticle As Integer, _
                                      Optional ByVal pIDDRStore As Integer = 0, _
                                      Optional ByVal pIDDDStoreDRow As Integer = 0, _
                                      Optional ByVal pCountPreReservations As Boolean = False, _
                                      Optional ByVal pCountSets As Boolean = False, _
                                      Optional ByVal pAltQuantity As Boolean = False) As Double

        Dim mSAFObject As ISAFObject
        Dim mQuantityPerSet As String = ""
        Dim mQuantityField As String

        ' Selects the column family. The reserved and pre-reserved columns are the same name
        ' prefixed with R and P, for example RAltQuantity and PAltQuantity.
        mQuantityField = If(pAltQuantity, "AltQuantity", "Quantity")

        CountStockBalance = 0
        ' Any error jumps to the end and returns the value computed so far, which is 0 if the
        ' failure happens before the balance line.
        On Error GoTo L0

        ' For a set article, the stock is counted in complete sets built from its completion
        ' components. A component quantity of 0 is treated as 1 to avoid dividing by zero.
        If pCountSets Then
            mQuantityPerSet = "Case When B.Quantity = 0 Then 1 Else B.Quantity End"

            ' Each component's available quantity is divided by the amount needed per set, and the
            ' minimum across components is taken. Example: component A with 10 in stock and 2 per
            ' set gives 5, component B with 3 in stock and 1 per set gives 3, so the result is 3
            ' sets. RQuantity and PQuantity are returned as 0 because the reservations are already
            ' inside the quantity.
            mSAFObject = pSAFConnect.Parent.InitObject("SELECT Min(X.Quantity) AS Quantity, 0 AS RQuantity, 0 AS PQuantity FROM (" & _
                                                        "SELECT Sum((A." & mQuantityField & " + A.R" & mQuantityField & If(pCountPreReservations, " + A.P" & mQuantityField, "") & ") / " & mQuantityPerSet & ") AS Quantity FROM DCurBalanceStore A " & _
                                                        "INNER JOIN GRArtCompletionRow B ON A.IDGRArticle = B.IDGRArticle " & _
                                                        "INNER JOIN GRArtCompletion C ON B.IDGRArtCompletion = C.ID " & _
                                                        "WHERE C.IDGRArticle = " & pIDGRArticle & If(pIDDRStore = 0, "", " AND A.IDDRStore = " & pIDDRStore) & _
                                                        " GROUP BY A.IDGRArticle ) X", , , , CType(9, SAFRecordSetType))
        Else
            ' With no store, the columns are summed over all stores. With a store, the single
            ' store row is read directly.
            mSAFObject = pSAFConnect.Parent.InitObject("SELECT " & If(pIDDRStore = 0, "Sum(" & mQuantityField & ")", mQuantityField) & " AS Quantity, " & If(pIDDRStore = 0, "Sum(R" & mQuantityField & ")", "R" & mQuantityField) & " AS RQuantity, " & If(pIDDRStore = 0, "Sum(P" & mQuantityField & ")", "P" & mQuantityField) & " AS PQuantity FROM DCurBalanceStore WHERE IDGRArticle = " & pIDGRArticle & If(pIDDRStore = 0, "", " AND IDDRStore = " & pIDDRStore))
        End If

        ' Available quantity is the quantity plus the R quantity, plus the P quantity only when
        ' pre-reservations are requested.
        CountStockBalance = CDbl(mSAFObject.Field("Quantity")) + CDbl(mSAFObject.Field("RQuantity")) + CDbl(If(pCountPreReservations, mSAFObject.Field("PQuantity"), 0))

        'když se jedná o registraci pohybu, pak je třeba udělat korekci o aktuální pohyb na tomto skladě
        ' a to tak že se u něj odečte jeho daný příspěvek a naopak přičte co tento pohyb do skladu daná
        ' skladová karta posílá.
        If pIDDDStoreDRow <> 0 Then
            mSAFObject = pSAFConnect.Parent.InitObject( _
                        "SELECT " & If(pAltQuantity, "AltQuantity", "BaseQuantity") & " AS Q, IDReceiverStore, IDSenderStore " & _
                        "FROM DDStoreDRow " & _
                        "WHERE ID = " & pIDDDStoreDRow & _
                        " AND IDGRArticle = " & pIDGRArticle & _
                        If(pIDDRStore <> 0, " AND (IDReceiverStore = " & pIDDRStore & " OR IDSenderStore = " & pIDDRStore & ")", "") & _
                        " AND ArticleType <> 'S'" & _
                        If(pCountPreReservations, "", " AND DealState <> 'P'"))

            If Not mSAFObject.EOF Then
                ' Across all stores, only movements in or out of the warehouse change the total. A
                ' row with no receiver subtracts Q, a row with no sender adds Q, and a transfer
                ' between two stores changes nothing.
                If pIDDRStore = 0 Then
                    If CInt(mSAFObject.Field("IDReceiverStore")) = 0 Then
                        CountStockBalance = CountStockBalance - CDbl(mSAFObject.Field("Q"))
                    ElseIf CInt(mSAFObject.Field("IDSenderStore")) = 0 Then
                        CountStockBalance = CountStockBalance + CDbl(mSAFObject.Field("Q"))
                    End If
                Else
                    ' For a single store, the row adds Q when this store receives and subtracts Q
                    ' when it sends.
                    If CInt(mSAFObject.Field("IDReceiverStore")) = pIDDRStore Then
                        CountStockBalance = CountStockBalance + CDbl(mSAFObject.Field("Q"))
                    ElseIf CInt(mSAFObject.Field("IDSenderStore")) = pIDDRStore Then
                        CountStockBalance = CountStockBalance - CDbl(mSAFObject.Field("Q"))
                    End If
                End If
            End If
        End If

L0:
    End Function

    ''' <summary>
    ''' Returns the price of an article for a customer on a date, or 0 when none is found. The
    ''' customer's IDGRPriceListC list is tried first, then its IDGRPriceList, then a list picked
    ''' through the article and customer price categories. From the starting list, the code follows
    ''' IDFirst until it finds a price row valid on the date in a list that is itself valid on that
    ''' date.
    ''' </summary>
    Public Function GetCompanyPrice(ByVal pSAFConnect As ISAFConnect, _
                                    ByVal pIDGRArticle As Integer, _
                                    ByVal pIDGRCompany As Integer, _
                                    Optional ByVal pDate As Date = #12:00:00 AM#) As Decimal

        Dim mSAFObject As ISAFObject = Nothing
        Dim mSAFArticle As ISAFObject
        Dim mSAFCompany As ISAFObject
        Dim mSAFPriceRows As ISAFObject
        Dim mSAFPriceList As ISAFObject
        Dim mIDGRPriceList As Integer
        Dim mIDGRPriceListOld As Integer
        Dim mFromPriceListC As Boolean

        GetCompanyPrice = 0

        ' The default parameter value is year 1, so omitting the date prices at today.
        If Year(pDate) < 1900 Then pDate = Today

        mSAFCompany = pSAFConnect.Parent.InitObject( _
               "SELECT IDGRPriceList, IDGRPriceListC, IDGRCompanyPriceCat " & _
               "FROM GRCompany " & _
               "WHERE ID = " & pIDGRCompany, , , , SAFRecordSetType.SAFRecordSetTypeForwardOnly)

        mSAFArticle = pSAFConnect.Parent.InitObject( _
               "SELECT IDGRArticlePriceCat " & _
               "FROM GRArticle " & _
               "WHERE ID = " & pIDGRArticle, , , , SAFRecordSetType.SAFRecordSetTypeForwardOnly)

        ' A nonzero special list is searched first without applying a price cut. If it yields no
        ' row, control later returns to L0 to use the ordinary list.
        If CInt(mSAFCompany.Field("IDGRPriceListC")) Then
            mFromPriceListC = True
            mIDGRPriceList = CInt(mSAFCompany.Field("IDGRPriceListC"))
            GoTo L1
        End If

L0:
        mFromPriceListC = False
        ' With no direct list, the list comes from GRPriceCatRel for the article's and customer's
        ' price categories. Without a customer category, or without a matching row, the result is
        ' 0.
        If CInt(mSAFCompany.Field("IDGRPriceList")) = 0 Then
            If CInt(mSAFCompany.Field("IDGRCompanyPriceCat")) Then
                mSAFObject = pSAFConnect.Parent.InitObject( _
                    "SELECT A.IDGRPriceList " & _
                    "FROM GRPriceCatRel A, GRArticle B " & _
                    "WHERE B.ID = " & pIDGRArticle & " AND B.IDGRArticlePriceCat = A.IDGRArticlePriceCat AND " & _
                    "A.IDGRCompanyPriceCat = " & mSAFCompany.Field("IDGRCompanyPriceCat"), , , , SAFRecordSetType.SAFRecordSetTypeForwardOnly)
            End If
            If mSAFObject Is Nothing Then GoTo L6
            If mSAFObject.EOF Then
                mSAFObject = Nothing
                GoTo L6
            End If
            mIDGRPriceList = CInt(mSAFObject.Field("IDGRPriceList"))
        Else
            mIDGRPriceList = CInt(mSAFCompany.Field("IDGRPriceList"))
        End If

L1:
        mSAFPriceRows = Nothing
        ' Rows of the current list for the article, ordered so the most recently started row is
        ' checked first.
        mSAFPriceRows = pSAFConnect.Parent.InitObject( _
            "SELECT * " & _
            "FROM GRPriceListRel " & _
            "WHERE IDGRArticle = " & pIDGRArticle & " AND " & _
            "IDGRPriceList = " & mIDGRPriceList & " " & _
            "ORDER BY BeginDate DESC, EndDate")
        If Not mSAFPriceRows.EOF Then GoTo L3

L2:
        mSAFPriceList = Nothing
        ' The current list has no row valid on pDate, so the search moves to its IDFirst list. A
        ' missing list or an IDFirst of 0 ends the walk at L5.
        mSAFPriceList = pSAFConnect.Parent.InitObject( _
            "SELECT IDFirst, IsBruto, WithoutPriceCut " & _
            "FROM GRPriceList " & _
            "WHERE ID = " & mIDGRPriceList)
        If Not mSAFPriceList.EOF Then
            If CInt(mSAFPriceList.Field("IDFirst")) Then
                mIDGRPriceList = CInt(mSAFPriceList.Field("IDFirst"))
            Else
                GoTo L5
            End If
        Else
            GoTo L5
        End If
        ' mSAFPriceRows is at EOF here, so L4 jumps back to L1 and searches the next list.
        GoTo L4

L3:
        With mSAFPriceRows
            While Not .EOF
                ' The first row whose BeginDate..EndDate covers pDate wins. An EndDate before 1900
                ' counts as open-ended.
                If CDate(.Field("BeginDate")) <= pDate And (CDate(.Field("EndDate")) >= pDate Or Year(CDate(.Field("EndDate"))) < 1900) Then
                    Exit While
                End If
                .NextRec()
            End While
            If .EOF Then GoTo L2
        End With

L4:
        If mSAFPriceRows.EOF Then GoTo L1

L5:
        mSAFPriceList = Nothing
        mIDGRPriceListOld = mIDGRPriceList
        ' Even when a row was found, the list itself must be valid on pDate. If it is not, the
        ' search restarts at L1 from the first valid list further down the chain.
        mIDGRPriceList = CheckPriceListDate(pSAFConnect, pDate, mIDGRPriceList)
        If mIDGRPriceListOld <> mIDGRPriceList And mIDGRPriceList <> 0 Then GoTo L1

        If mIDGRPriceList <> 0 Then
            ' The special list gave no price, so the ordinary list is tried from L0.
            If mSAFPriceRows.EOF And mFromPriceListC Then
                mFromPriceListC = False
                GoTo L0
            End If
            ' No row of the chain is valid on pDate, so there is no price.
            If mSAFPriceRows.EOF Then GoTo L6

            GetCompanyPrice = CDec(mSAFPriceRows.Field("Price"))
            ' The category cut is applied only outside the special list, and only when both the
            ' article and the customer have a price category. The cut is looked up for the list
            ' that supplied the row.
            If CInt(mSAFArticle.Field("IDGRArticlePriceCat")) <> 0 And CInt(mSAFCompany.Field("IDGRCompanyPriceCat")) <> 0 And Not mFromPriceListC Then
                mSAFObject = pSAFConnect.Parent.InitObject("SELECT A.PriceCut AS PriceCut " & _
                                                           "FROM GRPriceCatRel A " & _
                                                           "WHERE A.IDGRArticlePriceCat = " & mSAFArticle.Field("IDGRArticlePriceCat") & " AND " & _
                                                           "A.IDGRCompanyPriceCat = " & mSAFCompany.Field("IDGRCompanyPriceCat") & " AND " & _
                                                           "A.IDGRPriceList = " & mSAFPriceRows.Field("IDGRPriceList"), , , , SAFRecordSetType.SAFRecordSetTypeForwardOnly)
                If Not mSAFObject.EOF Then
                    ' PriceCut is a signed percentage added to the price and rounded to two
                    ' decimals. Example: 200 with a PriceCut of -10 gives 180.
                    GetCompanyPrice = CDec(Round(CDbl(GetCompanyPrice) * (1 + (CDbl(mSAFObject.Field("PriceCut")) / 100)), 2))
                End If
                mSAFObject = Nothing
            End If
            mSAFPriceList = Nothing
            Exit Function
        End If

' Reached with GetCompanyPrice still 0.
L6:
        mSAFPriceList = Nothing
        mSAFPriceRows = Nothing
    End Function

    'Ověří zda k zadanému datu jsou zadané ceníky platné a pokud ne, tak projde 
    'ceníky, které navazují.
    Private Function CheckPriceListDate(ByVal pSAFConnect As ISAFConnect, _
                                        ByVal pDate As Date, _
                                        ByVal pIDGRPriceList As Integer) As Integer

        Dim mSAFObject As ISAFObject
        Dim mBeginDate As Date
        Dim mEndDate As Date

        'Inicalizace
        '-----------
        CheckPriceListDate = 0

        'Zkontroluje zda se nalezneme ve zvoleném obdové bez duplikit v datumech
        '-----------------------------------------------------------------------
        If pDate > #12/30/1899# AndAlso pIDGRPriceList <> 0 Then

            ' Follows IDFirst from the given list until a list covers pDate. An EndDate equal to
            ' the zero date #12/30/1899# is treated as open-ended. Example: list 10 valid January
            ' to March with IDFirst 20, where list 20 is open-ended; a date in May returns 20.
            Do
                mSAFObject = Nothing
                mSAFObject = pSAFConnect.Parent.InitObject("SELECT BeginDate, EndDate, IDFirst FROM GRPriceList WHERE ID = " & pIDGRPriceList)
                With mSAFObject
                    If Not .EOF Then
                        mBeginDate = CDate(.Field("BeginDate"))
                        mEndDate = CDate(.Field("EndDate"))

                        If (pDate >= mBeginDate) And Not (pDate > mEndDate AndAlso mEndDate <> #12/30/1899#) Then
                            CheckPriceListDate = pIDGRPriceList
                            Exit Do
                        Else
                            ' The end of the chain (IDFirst 0) or a missing list leaves the result
                            ' at 0.
                            If CInt(.Field("IDFirst")) Then pIDGRPriceList = CInt(.Field("IDFirst")) Else Exit Do
                        End If
                    End If
                End With
            Loop Until mSAFObject.EOF
        Else
            ' With no date or no list, the ID is returned unchanged without any check.
            CheckPriceListDate = pIDGRPriceList
        End If

        mSAFObject = Nothing
    End Function

End Module
