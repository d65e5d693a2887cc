' Works out article cost, stock balance and company selling price from article, balance,
' document-row and price-list tables. Each SQL statement is built by string concatenation, and
' rows are read through pSAFConnect.Parent.InitObject. CountCost returns one of three values: the
' article's fixed cost, a price from the store's price list, or a stored or running average cost.
' CountStockBalance adds up current, reserved and optionally pre-reserved quantities, then
' corrects the total by one document row. GetCompanyPrice and its helper CheckPriceListDate climb
' price lists through their IDFirst links until they find a price valid on the given date. Option
' Compare Text makes the article-type tests, such as "S" and Like "P*", case-insensitive.
Option Compare Text

Imports SAFVB = Microsoft.VisualBasic
Imports SAFTypeLib

Partial Public Module SAFServFunctions


    ''' <summary>
    ''' Returns a cost as Object, or 0 when nothing matches. A pArticleType other than "X" overrides
    ''' the article's own type. For P-type articles with a store, the price row's unit is written
    ''' back through pIDGRPriceListUnit; on every other path that argument is left as passed.
    ''' </summary>
    Public Function CountCost(ByVal pSAFConnect As ISAFConnect, _
                              ByVal pIDGRArticle As Integer, _
                              ByVal pIDDRStore As Integer, _
                              Optional ByVal pIDDoc As Integer = 0, _
                              Optional ByVal pResetOptions As Boolean = False, _
                              Optional ByVal pArticleType As String = "X", _
                              Optional ByRef pIDGRPriceListUnit As Integer = 0) _
                              As Object

        ' The two option flags are kept across calls and reread only while sLoadedOptions is
        ' False. A change to the CostCounting options is therefore seen only after a call with
        ' pResetOptions True. Each return path sets sLoadedOptions once the options have been
        ' used.
        Static sCostByStore As Boolean
        Static sRunningCost As Boolean
        Static sLoadedOptions As Boolean

        Dim tCost As Object
        Dim tArticleType As String
        Dim tSQL As String = ""
        Dim tRS As ISAFObject
        Dim tDate As String
        Dim tIDGRPriceList As Integer

        tArticleType = ""
        tDate = ""
        tCost = 0
        If pResetOptions Then
            sLoadedOptions = False
        End If
        If Not sLoadedOptions Then
            sCostByStore = pSAFConnect.GetOption(0, "CostCounting", "CostByStore")
            sRunningCost = pSAFConnect.GetOption(0, "CostCounting", "RunningCost")
        End If

        tArticleType = pArticleType

        ' If the article row is missing, the type checks are skipped and the cost falls through to
        ' the running or stored cost below.
        tRS = pSAFConnect.Parent.InitObject("SELECT ArticleType, Cost FROM GRArticle WHERE ID = " & pIDGRArticle, "", "", "", SAFRecordSetType.efrsAdoStatic)
        If Not tRS.EOF Then
            If tArticleType = "X" Then tArticleType = tRS.Field("ArticleType")

            ' Type "S" returns the Cost kept on the article row, without consulting the store or
            ' the cost options.
            If tArticleType = "S" Then
                tCost = tRS.Field("Cost")
                tRS = Nothing
                sLoadedOptions = True
                Return tCost
            ElseIf pIDDRStore <> 0 And tArticleType Like "P*" Then
                tRS = Nothing
                If tArticleType = "PC" Then
                    tRS = pSAFConnect.Parent.InitObject("SELECT IDComplPriceList AS IDGRPriceList FROM DRStore WHERE ID = " & pIDDRStore, "", "", "", SAFRecordSetType.efrsAdoForwardOnly)
                Else
                    tRS = pSAFConnect.Parent.InitObject("SELECT IDGRPriceList FROM DRStore WHERE ID = " & pIDDRStore, "", "", "", SAFRecordSetType.efrsAdoForwardOnly)
                End If
                tIDGRPriceList = tRS.Field("IDGRPriceList")
                tRS = Nothing

                ' The price date is the document's DocDate when pIDDoc names an existing document,
                ' otherwise today. SQLDate formats it for embedding in the query.
                If pIDDoc <> 0 Then
                    tRS = pSAFConnect.Parent.InitObject("SELECT DocDate FROM GDocument WHERE ID = " & pIDDoc, "", "", "", SAFRecordSetType.efrsAdoForwardOnly)
                    If tRS.EOF Then
                        tDate = SQLDate(Today, False, False)
                    Else
                        tDate = SQLDate(tRS.Field("DocDate"), False, False)
                    End If
                    tRS = Nothing
                Else
                    tDate = SQLDate(Today, False, False)
                End If

                ' Searches up to five levels of price lists linked by IDFirst, starting at the
                ' store's list (subquery C). B weights the article by the lowest level whose list
                ' is valid on tDate and has a GRPriceListRel row for it; an EndDate before 1900
                ' counts as open-ended, and 5 is the catch-all. The outer query takes the row from
                ' C's list at that level. Example: store list L1 has IDFirst L2 and only L2 prices
                ' the article today, so the weight is 2.
                tRS = pSAFConnect.Parent.InitObject("SELECT A.IDGRArticle, A.IDGRPriceList, A.IDGRUnit, A.Price " & "FROM GRPriceListRel A, " & _
                     "(SELECT WA.IDGRArticle, Min(case WA.IDGRPriceList when WB.ID_1 then 1 " & "when WB.ID_2 then 2 when WB.ID_3 then 3 " & _
                     "when WB.ID_4 then 4 else 5 end) AS Weight FROM GRPriceListRel WA, " & "(SELECT case when " & tDate & " >= WA1.BeginDate AND " & "(" & tDate & _
                     " <= WA1.EndDate OR Year(WA1.EndDate) < 1900) then WA1.ID else 0 end AS ID_1, " & "case when " & tDate & " >= WA2.BeginDate AND " & "(" & _
                     tDate & " <= WA2.EndDate OR Year(WA2.EndDate) < 1900) then WA2.ID else 0 end AS ID_2, " & "case when " & tDate & " >= WA3.BeginDate AND " & _
                     "(" & tDate & " <= WA3.EndDate OR Year(WA3.EndDate) < 1900) then WA3.ID else 0 end AS ID_3, " & "case when " & tDate & " >= WA4.BeginDate AND " & _
                     "(" & tDate & " <= WA4.EndDate OR Year(WA4.EndDate) < 1900) then WA4.ID else 0 end AS ID_4, " & _
                     "case when " & tDate & " >= WA5.BeginDate AND " & "(" & tDate & " <= WA5.EndDate OR Year(WA5.EndDate) < 1900) then WA5.ID else 0 end AS ID_5 " & _
                     "FROM GRPriceList WA1 " & "LEFT JOIN GRPriceList WA2 ON WA1.IDFirst = WA2.ID " & "LEFT JOIN GRPriceList WA3 ON WA2.IDFirst = WA3.ID " & _
                     "LEFT JOIN GRPriceList WA4 ON WA3.IDFirst = WA4.ID " & "LEFT JOIN GRPriceList WA5 ON WA4.IDFirst = WA5.ID " & _
                     "WHERE " & tIDGRPriceList & " In (WA1.ID, WA2.ID, WA3.ID, WA4.ID, WA5.ID)) WB " & "WHERE WA.IDGRArticle = " & pIDGRArticle & _
                     " GROUP BY WA.IDGRArticle) B, " & "(SELECT A1.ID AS ID_1, A2.ID AS ID_2, A3.ID AS ID_3, A4.ID AS ID_4, A5.ID AS ID_5 " & _
                     "FROM GRPriceList A1 " & "LEFT JOIN GRPriceList A2 ON A1.IDFirst = A2.ID " & "LEFT JOIN GRPriceList A3 ON A2.IDFirst = A3.ID " & _
                     "LEFT JOIN GRPriceList A4 ON A3.IDFirst = A4.ID " & "LEFT JOIN GRPriceList A5 ON A4.IDFirst = A5.ID " & "WHERE " & tIDGRPriceList & _
                     " In (A1.ID)) C " & "WHERE A.IDGRArticle = B.IDGRArticle AND " & _
                     "(case B.Weight when 1 then C.ID_1 when 2 then C.ID_2 when 3 then C.ID_3 when 4 then C.ID_4 else C.ID_5 end) = A.IDGRPriceList", _
                     "", "", "", SAFRecordSetType.efrsAdoForwardOnly)
                ' With no matching price row the cost is 0 and pIDGRPriceListUnit is unchanged.
                If tRS.EOF Then
                    tCost = 0
                Else
                    pIDGRPriceListUnit = tRS.Field("IDGRUnit")
                    tCost = tRS.Field("Price")
                End If
                tRS = Nothing
                sLoadedOptions = True
                Return tCost
            End If
        End If
        tRS = Nothing

        ' Running cost is total AmountBase divided by total Quantity plus RQuantity. Stores are
        ' filtered only when a store is given and CostByStore is on; otherwise all stores are
        ' pooled. A zero quantity gives 0 instead of a division by zero.
        If sRunningCost Then
            If pIDDoc = 0 Then
                tSQL = "SELECT (Case When IsNull(Sum(Quantity + RQuantity), 0) = 0 Then 0 " & "Else IsNull(Sum(AmountBase), 0) / IsNull(Sum(Quantity + RQuantity), 0) " & _
                       "End) AS Cost FROM DCurBalanceStore WHERE IDGRArticle = " & pIDGRArticle & CStr(IIf(pIDDRStore = 0 Or Not sCostByStore, _
                       "", " AND IDDRStore = " & pIDDRStore))
            Else
                ' With a document, the DDStoreDRow rows whose ID is pIDDoc are added back to both
                ' amount and quantity. Only rows for the store (or any sender, when unfiltered)
                ' count, excluding type "S" and DealState 'P'. Example: a balance of 10 units
                ' worth 100 plus a row sending 2 units costing 20 gives (100 + 20) / (10 + 2) =
                ' 10.
                tSQL = "SELECT (Case When IsNull(DC.Quantity + R.BaseQuantity, 0) = 0 Then 0 " & "Else (DC.AmountBase + R.Cost) / (DC.Quantity + R.BaseQuantity) " & _
                       "End) AS Cost FROM " & "(SELECT IsNull(Sum(Quantity + RQuantity), 0) AS Quantity, " & "IsNull(Sum(AmountBase), 0) AS AmountBase " & _
                       "FROM DCurBalanceStore WHERE IDGRArticle = " & pIDGRArticle & CStr(IIf(pIDDRStore = 0 Or Not sCostByStore, "", " AND IDDRStore = " & _
                       pIDDRStore)) & ") DC, " & "(SELECT IsNull(Sum(BaseQuantity), 0) AS BaseQuantity, IsNull(Sum(Cost), 0) AS Cost " & _
                       "FROM DDStoreDRow " & "WHERE ID = " & pIDDoc & " AND IDGRArticle = " & pIDGRArticle & CStr(IIf(pIDDRStore = 0 Or Not sCostByStore, _
                       " AND IDSenderStore Is Not Null ", " AND IDSenderStore = " & pIDDRStore)) & " AND ArticleType <> 'S' " & _
                       "AND DealState <> 'P') R"
            End If

            tRS = pSAFConnect.Parent.InitObject(tSQL, "", "", "", SAFRecordSetType.efrsAdoKeysetUpd)
        Else
            ' Without running cost, the stored Cost is read per store when CostByStore is on,
            ' otherwise from the article row.
            If sCostByStore Then
                tRS = pSAFConnect.Parent.InitObject("SELECT Cost FROM DCurBalanceStore WHERE IDDRStore = " & pIDDRStore & " AND IDGRArticle = " & _
                                                    pIDGRArticle, "", "", "", SAFRecordSetType.efrsAdoStatic)
            Else
                tRS = pSAFConnect.Parent.InitObject("SELECT Cost FROM GRArticle WHERE ID = " & pIDGRArticle, "", "", "", SAFRecordSetType.efrsAdoStatic)
            End If
        End If
        ' A missing row leaves the cost at 0.
        If Not tRS.EOF Then
            tCost = tRS.Field("Cost")
        End If
        tRS = Nothing
        sLoadedOptions = True
        Return tCost
    End Function

    ''' <summary>
    ''' Returns the article's quantity, using the AltQuantity columns when pAltQuantity is True;
    ''' pIDDRStore 0 covers all stores.
    ''' </summary>
    Public Function CountStockBalance(ByVal pSAFConnect As ISAFConnect, _
                                ByVal pIDGRArticle As Integer, _
                                Optional ByVal pIDDRStore As Integer = 0, _
                                Optional ByVal pIDDDStoreDRow As Integer = 0, _
                                Optional ByVal pCountPreReservations As Boolean = False, _
                                Optional ByVal pCountSets As Boolean = False, _
                                Optional ByVal pAltQuantity As Boolean = False) _
                                As Double

        Dim tRS As ISAFObject
        Dim tSQLP As String = ""
        Dim tS As String

        tS = CStr(IIf(pAltQuantity, "AltQuantity", "Quantity"))

        '  Counting the basic balance 
        CountStockBalance = 0
        ' Any runtime error jumps to Err and returns the value reached so far. That is 0 before
        ' the base balance is assigned, and the uncorrected balance during the correction step.
        On Error GoTo Err
        ' For a set article, each component's available quantity is divided by the number needed
        ' per set, with 0 treated as 1, and summed across stores. The smallest result is the
        ' number of complete sets. Example: components with 10 and 7 available, needing 2 and 1
        ' per set, give Min(5, 7) = 5. Pre-reservations are folded into the sum here, so PQuantity
        ' is 0.
        If pCountSets Then
            tSQLP = "Case When B.Quantity = 0 Then 1 Else B.Quantity End"
            tRS = pSAFConnect.Parent.InitObject("SELECT Min(X.Quantity) AS Quantity, 0 AS RQuantity, 0 AS PQuantity " & _
                                               "FROM (SELECT Sum((A." & tS & " + A.R" & tS & CStr(IIf(pCountPreReservations, " + A.P" & tS, "")) & _
                                               ") / " & tSQLP & _
                                               ") AS Quantity " & _
                                               "FROM DCurBalanceStore A " & _
                                               "INNER JOIN GRArtCompletionRow B ON A.IDGRArticle = B.IDGRArticle " & _
                                               "INNER JOIN GRArtCompletion C ON B.IDGRArtCompletion = C.ID " & _
                                               "WHERE C.IDGRArticle = " & pIDGRArticle & _
                                               CStr(IIf(pIDDRStore = 0, "", " AND A.IDDRStore = " & pIDDRStore)) & _
                                               " GROUP BY A.IDGRArticle ) X", "", "", "", SAFRecordSetType.efrsAdoStatic)
        Else
            ' With a store, that row's columns are read directly; without one, they are summed
            ' across stores.
            tRS = pSAFConnect.Parent.InitObject("SELECT " & CStr(IIf(pIDDRStore = 0, "Sum(" & tS & ")", tS)) & " AS Quantity, " & _
                                              CStr(IIf(pIDDRStore = 0, "Sum(R" & tS & ")", "R" & tS)) & " AS RQuantity, " & _
                                              CStr(IIf(pIDDRStore = 0, "Sum(P" & tS & ")", "P" & tS)) & " AS PQuantity FROM " & _
                                              "DCurBalanceStore WHERE IDGRArticle = " & pIDGRArticle & CStr(IIf( _
                                              pIDDRStore = 0, "", " AND IDDRStore = " & pIDDRStore)), "", "", "", SAFRecordSetType.efrsAdoStatic)
        End If

        ' The base balance is Quantity plus RQuantity, plus PQuantity only when pre-reservations
        ' are counted.
        CountStockBalance = tRS.Field("Quantity") + tRS.Field("RQuantity") + CDbl(IIf(pCountPreReservations, tRS.Field("PQuantity"), 0))


        ' Counting corrections 
        If pIDDDStoreDRow <> 0 Then
            ' Reads the given document row for this article. With a store, the row must send from
            ' or receive into that store. Type "S" rows are excluded, and DealState 'P' rows count
            ' only when pre-reservations do.
            tRS = pSAFConnect.Parent.InitObject("SELECT " & CStr(IIf(pAltQuantity, "AltQuantity", "BaseQuantity")) & " AS Q, " & _
                                               "IDReceiverStore, IDSenderStore FROM DDStoreDRow " & _
                                               "WHERE ID = " & pIDDDStoreDRow & " AND IDGRArticle = " & pIDGRArticle & _
                                               CStr(IIf(pIDDRStore = 0, "", " AND (IDReceiverStore = " & pIDDRStore & _
                                               " OR IDSenderStore = " & pIDDRStore & ")")) & " AND ArticleType <> 'S'" & _
                                               CStr(IIf(pCountPreReservations, "", " AND DealState <> 'P'")), "", "", "", _
                                               SAFRecordSetType.efrsAdoForwardOnly)

            If Not tRS.EOF Then
                ' Over all stores, a row with no receiving store lowers the total and a row with
                ' no sending store raises it. A transfer with both stores set leaves the total
                ' unchanged. For a single store, receiving adds Q and sending subtracts it.
                If pIDDRStore = 0 Then
                    If tRS.Field("IDReceiverStore") = 0 Then
                        CountStockBalance = CountStockBalance - tRS.Field("Q")
                    ElseIf tRS.Field("IDSenderStore") = 0 Then
                        CountStockBalance = CountStockBalance + tRS.Field("Q")
                    End If
                ElseIf tRS.Field("IDReceiverStore") = pIDDRStore Then
                    CountStockBalance = CountStockBalance + tRS.Field("Q")
                ElseIf tRS.Field("IDSenderStore") = pIDDRStore Then
                    CountStockBalance = CountStockBalance - tRS.Field("Q")
                End If
            End If
        End If

Err:
    End Function

    ''' <summary>
    ''' Returns the company's price for the article on pDate, or 0 when no list yields one.
    ''' OtherPrice picks the company's normal list and ReadPrice looks for a dated price row.
    ''' NextPrice climbs to the parent list, NoPrice checks the list's own dates, and Chyba ends
    ''' with 0.
    ''' </summary>
    Public Function GetCompanyPrice(ByVal pSAFConnect As ISAFConnect, _
                                ByVal pIDGRArticle As Integer, _
                                ByVal pIDGRCompany As Integer, _
                                Optional ByVal pDate As Date = #12:00:00 AM#) _
                                As Decimal

        Dim tRS1 As ISAFObject
        Dim tRS2 As ISAFObject
        Dim tRS3 As ISAFObject
        Dim tRS4 As ISAFObject
        Dim tRS5 As ISAFObject
        Dim tPriceCut As Boolean
        Dim tIDGRPriceList As Integer
        Dim tIDGRPriceListOld As Integer

        GetCompanyPrice = 0
        ' The default #12:00:00 AM# falls in year 1, so an omitted date becomes today.
        If SAFVB.Year(pDate) < 1900 Then pDate = Today

        tRS1 = Nothing
        tRS2 = pSAFConnect.Parent.InitObject("SELECT IDGRPriceList, IDGRPriceListC, IDGRCompanyPriceCat FROM GRCompany " & "WHERE ID = " & pIDGRCompany, _
                                             "", "", "", SAFRecordSetType.efrsAdoStatic)
        tRS3 = pSAFConnect.Parent.InitObject("SELECT IDGRArticlePriceCat FROM GRArticle " & "WHERE ID = " & pIDGRArticle, "", "", "", SAFRecordSetType.efrsAdoStatic)

        ' The price-cut list IDGRPriceListC is tried first. tPriceCut records this so that a
        ' failure can fall back through OtherPrice.
        If tRS2.Field("IDGRPriceListC") <> 0 Then
            tPriceCut = True
            tIDGRPriceList = tRS2.Field("IDGRPriceListC")
        Else
OtherPrice:
            tPriceCut = False
            ' With no direct list, the list comes from GRPriceCatRel for the article's and
            ' company's price categories. No category or no matching row goes to Chyba and returns
            ' 0.
            If tRS2.Field("IDGRPriceList") = 0 Then
                If tRS2.Field("IDGRCompanyPriceCat") <> 0 Then
                    tRS1 = pSAFConnect.Parent.InitObject("SELECT A.IDGRPriceList FROM GRPriceCatRel A, GRArticle B " & "WHERE B.ID = " & pIDGRArticle & _
                                                         " AND B.IDGRArticlePriceCat = A.IDGRArticlePriceCat AND A.IDGRCompanyPriceCat = " & _
                                                         tRS2.Field("IDGRCompanyPriceCat") _
                                                         , "", "", "", SAFRecordSetType.efrsAdoStatic)
                End If
                If tRS1 Is Nothing Then GoTo Chyba
                If tRS1.EOF Then
                    tRS1 = Nothing
                    GoTo Chyba
                Else
                    tIDGRPriceList = tRS1.Field("IDGRPriceList")
                End If
            Else
                tIDGRPriceList = tRS2.Field("IDGRPriceList")
            End If
        End If

ReadPrice:
        tRS4 = Nothing

        ' Rows are scanned newest BeginDate first, so the latest-starting price valid on pDate
        ' wins.
        tRS4 = pSAFConnect.Parent.InitObject("SELECT * FROM GRPriceListRel WHERE IDGRArticle = " & pIDGRArticle & " AND IDGRPriceList = " & tIDGRPriceList & _
                                             " ORDER BY BeginDate DESC, EndDate", "", "", "", SAFRecordSetType.efrsAdoForwardOnly)

        If tRS4.EOF Then
NextPrice:
            tRS5 = Nothing
            ' When the list has no valid row, the search moves to its IDFirst parent. A list with
            ' no parent, or a missing list, goes to NoPrice with tRS4 at EOF.
            tRS5 = pSAFConnect.Parent.InitObject("SELECT IDFirst, IsBruto, WithoutPriceCut FROM GRPriceList WHERE ID = " & tIDGRPriceList, _
                                                 "", "", "", SAFRecordSetType.efrsAdoForwardOnly)
            If Not tRS5.EOF Then
                If tRS5.Field("IDFirst") <> 0 Then
                    tIDGRPriceList = tRS5.Field("IDFirst")
                Else : GoTo NoPrice
                End If
            Else : GoTo NoPrice
            End If
        Else
            With tRS4
                Do While Not .EOF
                    If CDate(.Field("BeginDate")) <= pDate And (CDate(.Field("EndDate")) >= pDate Or SAFVB.Year(.Field("EndDate")) < 1900) Then
                        Exit Do
                    End If
                    .NextRec()
                Loop
                If .EOF Then GoTo NextPrice
            End With
        End If
        ' EOF here means a parent list was just chosen and must be read. Otherwise tRS4 sits on a
        ' valid row.
        If tRS4.EOF Then GoTo ReadPrice

NoPrice:
        tRS5 = Nothing
        tIDGRPriceListOld = tIDGRPriceList
        ' A found price is still checked against its list's own BeginDate and EndDate. If
        ' CheckPriceListDate returns a different, nonzero list, the search restarts at ReadPrice
        ' with that list.
        tIDGRPriceList = CheckPriceListDate(pSAFConnect, pDate, tIDGRPriceList)
        If tIDGRPriceListOld <> tIDGRPriceList And tIDGRPriceList <> 0 Then GoTo ReadPrice

        ' A price-cut list with no price, or not valid on pDate, gives way to the other lists.
        If tIDGRPriceList = 0 And Not tPriceCut Then
        ElseIf (tIDGRPriceList = 0 Or tRS4.EOF) And tPriceCut Then
            tPriceCut = False
            GoTo OtherPrice
        ElseIf tRS4.EOF Then
        Else
            GetCompanyPrice = tRS4.Field("Price")

            ' A price from the normal lists is adjusted when both price categories are set. The
            ' category relation for the list that supplied the row scales it by PriceCut percent,
            ' rounded to 2 decimals. Example: 200 with PriceCut -10 gives 180.00. A price from the
            ' price-cut list is never adjusted.
            If tRS3.Field("IDGRArticlePriceCat") <> 0 And tRS2.Field("IDGRCompanyPriceCat") <> 0 Then
                If Not tPriceCut Then
                    tRS1 = pSAFConnect.Parent.InitObject("SELECT A.PriceCut AS PriceCut FROM GRPriceCatRel A " & _
                                                        "WHERE A.IDGRArticlePriceCat = " & tRS3.Field("IDGRArticlePriceCat") & _
                                                        " AND A.IDGRCompanyPriceCat = " & tRS2.Field("IDGRCompanyPriceCat") & _
                                                        " AND A.IDGRPriceList = " & tRS4.Field("IDGRPriceList"), _
                                                        "", "", "", SAFRecordSetType.efrsAdoStatic)

                    If Not tRS1.EOF Then GetCompanyPrice = Round(CDec(GetCompanyPrice) * (1 + tRS1.Field("PriceCut") / 100), 2)
                    tRS1 = Nothing
                End If
            End If
            tRS5 = Nothing
        End If
        ' Every outcome after NoPrice leaves here, including those that found no price and return
        ' 0.
        Exit Function

' Reached when no company list could be chosen; the result stays 0.
Chyba:
        tRS5 = Nothing
        tRS4 = Nothing
    End Function

    ''' <summary>
    ''' Returns the first list, starting at pIDGRPriceList and following IDFirst, whose own dates
    ''' span pDate. An EndDate equal to Date0 counts as open-ended. Returns 0 when the chain ends or
    ''' a list is missing.
    ''' </summary>
    Private Function CheckPriceListDate(ByVal pSAFConnect As ISAFConnect, _
                                        ByVal pDate As Date, _
                                        ByVal pIDGRPriceList As Integer) _
                                        As Integer

        Dim tBeginDate As Date
        Dim tEndDate As Date
        Dim tRS As ISAFObject

        ' When pDate is not after Date0, or the id is 0, the id is returned unchanged. The integer
        ' id counts as True when nonzero.
        If pDate > Date0 And pIDGRPriceList Then
            Do
                tRS = Nothing

                tRS = pSAFConnect.Parent.InitObject("SELECT BeginDate, EndDate, IDFirst FROM GRPriceList WHERE ID = " & pIDGRPriceList, "", "", "", _
                                                    SAFRecordSetType.efrsAdoForwardOnly)
                With tRS
                    If Not .EOF Then
                        tBeginDate = .Field("BeginDate")
                        tEndDate = .Field("EndDate")
                        ' Example: pDate lies after L1's EndDate but inside L2's dates, so L1 is
                        ' passed over through its IDFirst and L2 is returned.
                        If pDate >= tBeginDate And Not (pDate > tEndDate And tEndDate <> Date0) Then
                            CheckPriceListDate = pIDGRPriceList
                            Exit Do
                        ElseIf .Field("IDFirst") <> 0 Then
                            pIDGRPriceList = .Field("IDFirst")
                        Else : Exit Do
                        End If
                    End If
                End With
            Loop Until tRS.EOF
        Else
            CheckPriceListDate = pIDGRPriceList
        End If
        tRS = Nothing
    End Function

End Module
