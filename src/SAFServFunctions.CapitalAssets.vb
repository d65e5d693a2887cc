' Works out the running balance of one capital asset as of a date: basic cost, depreciated cost,
' quantity, the current depreciation rate and the depreciation charge for the month that is still
' in progress. It fixes an anchor date from the latest amortization run and the accounting years,
' and builds one SQL query. That query returns either a single summary row up to the anchor
' followed by the later document rows, or every row up to the date. A month-by-month loop then
' adds receipts and rebuilds, takes off consumption, and charges monthly depreciation until it
' passes the target date. Option Compare Text makes every string test below, such as the DocName
' and DepreciationBegin checks, case-insensitive.
Option Compare Text

Imports SAFTypeLib

Partial Public Module SAFServFunctions

    ''' <summary>
    ''' Returns True and fills the ByRef outputs on success. It returns False, leaving the outputs
    ''' untouched, when the connection is Nothing, the asset ID is 0, no date can be found, or any
    ''' runtime error jumps to L_Exit. With IDCADocRow set, the balance is taken just before that
    ''' row; otherwise it is taken at DocDate.
    ''' </summary>
    Function CountCABalance(SAFConnect As ISAFConnect, IDCRCapitalAssets As Integer, Optional IDCADocRow As Integer = 0, Optional DocDate As Date = Date0, Optional ByRef BasicCost As Decimal = 0, Optional ByRef BasicCostRef As Decimal = 0, Optional ByRef DepreciatedCost As Decimal = 0, Optional ByRef DepreciatedCostRef As Decimal = 0, Optional ByRef DepreciationRate As Double = 0&, Optional ByRef DepreciationAmount As Decimal = 0, Optional ByRef DepreciationAmountRef As Decimal = 0, Optional ByRef Quantity As Double = 0&, Optional ByRef IDCALastRegRow As Integer = 0) As Boolean


        Dim CBasicCost As Decimal
        Dim CBasicCostRef As Decimal
        Dim CQuantity As Double
        Dim CBaseQuantity As Double
        Dim CDepreciatedCost As Decimal
        Dim CDepreciatedCostRef As Decimal
        Dim CDocDate As Date
        Dim CDepreciationDocDate As Date
        Dim CLastDepreciAmortizing As Date
        Dim CAmortizingCostBlockFit As Boolean
        Dim CDepreciatedCostD As Decimal
        Dim CDepreciatedCostDRef As Decimal
        Dim CDepreciatedCostB As Decimal
        Dim CDepreciatedCostBRef As Decimal

        Dim CLastRegDate As Date

        Dim CFirstRegDate As Date

        Dim CFoundFirstRecord As Boolean

        Dim CCADocRowH As ISAFObject
        Dim LastRateOfDepreciationAmortizing As Double
        Dim CCurrentDepreciationRate As Double
        Dim CIDCALastRegRow As Integer

        Dim CTempCost As Decimal
        Dim CTempCostRef As Decimal

        Dim SQLCode As String
        Dim SQLHelp As String

        Dim CAccountingYearBegin As Date


        SQLCode = ""
        SQLHelp = ""

        ' Any failure in the queries, field reads or conversions below skips to the end, so the
        ' function keeps its default False result.
        On Error GoTo L_Exit

        If SAFConnect Is Nothing Then
            Exit Function
        End If

        If IDCRCapitalAssets = 0 Then
            Exit Function
        End If

        ' The SQL Server hint is put into every FROM clause below so that these reads do not wait
        ' on row locks.
        If SAFConnect.DBType = DBTypeEnum.MSSQL Then SQLHelp = " with (nolock) "

        ' DocDate is passed by value, so filling it from the document row changes only the local
        ' copy that the queries below use.
        If DocDate = Date0 Then
            If IDCADocRow <> 0 Then
                SQLCode = "select docdate from cadocrow" & SQLHelp & " where id=" & IDCADocRow
                CCADocRowH = SAFConnect.Parent.InitObject(SQLCode)
                DocDate = CCADocRowH.Field("docdate")
                CCADocRowH = Nothing
            End If
        End If

        If DocDate = Date0 Then
            Exit Function
        End If


        ' Finds the latest amortization run dated before DocDate. The query does not filter on the
        ' asset, so the run can belong to any asset.
        SQLCode = "select max(docdate) as amortdate from cadocrow" & SQLHelp & " where docname='CDAmortizing' and docdate<" & SQLDate(DocDate, False, False)
        CCADocRowH = SAFConnect.Parent.InitObject(SQLCode)
        CLastDepreciAmortizing = CCADocRowH.Field("amortdate")
        CCADocRowH = Nothing

        ' Years are read newest first. The value after one NextRec is kept, and it is replaced by
        ' the value after a second NextRec when that row exists.
        CCADocRowH = SAFConnect.Parent.InitObject("SELECT AccYearBegin FROM BRAccountingYear ORDER BY AccYearBegin DESC")
        With CCADocRowH
            If Not .EOF Then
                .NextRec()
                If Not .EOF Then
                    CAccountingYearBegin = .Field("AccYearBegin")

                    .NextRec()
                    If Not .EOF Then
                        CAccountingYearBegin = .Field("AccYearBegin")
                    End If
                End If

            End If
        End With
        CCADocRowH = Nothing

        ' An anchor older than the chosen year start is moved up to that start, but never past
        ' DocDate.
        If CLastDepreciAmortizing < CAccountingYearBegin Then

            If CAccountingYearBegin < DocDate Then
                CLastDepreciAmortizing = CAccountingYearBegin
            Else
                CLastDepreciAmortizing = DocDate
            End If
        End If

        ' An anchor at or below OA day 2 means no usable amortization date. In that case every row
        ' but an amortization run is stepped from the first one.
        If CLastDepreciAmortizing > Date.FromOADate(2) Then
            ' Builds one summary row, labelled CDAmortizing, that covers all of this asset's rows
            ' up to the anchor. Movements add nothing, consumption counts as negative, and
            ' amortization runs lower the depreciated cost. The row is attached to the latest
            ' receipt or movement at or before the anchor. Its rate comes from the latest receipt,
            ' movement or rebuild.
            SQLCode = "( SELECT 'CDAmortizing' as DocName, " & _
                                        "(SELECT TOP 1 CR.ID FROM CADocRow CR" & SQLHelp & " WHERE CR.DocDate <= " & _
                                            SQLDate(CLastDepreciAmortizing, False, False) & _
                                            " AND CR.DocName IN ('CDReceipts', 'CDMovement') AND CR.IDCRCapitalAssets=" & _
                                            IDCRCapitalAssets & " ORDER BY CR.DocDate DESC, CR.ID DESC) as IDCADocRow, " & _
                                        "(SELECT TOP 1 CR.ID FROM CADocRow CR" & SQLHelp & " WHERE CR.DocDate <= " & _
                                            SQLDate(CLastDepreciAmortizing, False, False) & _
                                            " AND CR.DocName IN ('CDReceipts', 'CDMovement', 'CDRebuilding') AND CR.IDCRCapitalAssets=" & _
                                            IDCRCapitalAssets & " ORDER BY CR.DocDate DESC, CR.ID DESC) as RateID, " & _
                                        "R.IDCRCapitalAssets," & _
                                            " Sum(case R.DocName when 'CDMovement' then 0 when 'CDConsumption' then -R.Quantity else R.Quantity end) as Quantity," & _
                                            " Sum(case R.DocName when 'CDMovement' then 0 when 'CDConsumption' then -R.BaseQuantity else R.BaseQuantity end) as BaseQuantity," & _
                                            " Sum(case R.DocName when 'CDMovement' then 0 when 'CDConsumption' then -R.BasicCost else R.BasicCost end) as BasicCost," & _
                                            " Sum(case R.DocName when 'CDMovement' then 0 when 'CDConsumption' then -R.BasicCostRef else R.BasicCostRef end) as BasicCostRef," & _
                                            " Sum(case R.DocName when 'CDMovement' then 0 when 'CDAmortizing' then -R.DepreciatedCost when 'CDConsumption' then -R.DepreciatedCost else R.DepreciatedCost end) as DepreciatedCost," & _
                                            " Sum(case R.DocName when 'CDMovement' then 0 when 'CDAmortizing' then -R.DepreciatedCostRef when 'CDConsumption' then -R.DepreciatedCostRef else R.DepreciatedCostRef end) as DepreciatedCostRef" & _
                                        " FROM CADocRow R " & SQLHelp & _
                                        " WHERE R.DocDate <= " & SQLDate(CLastDepreciAmortizing, False, False) & _
                                            " AND R.IDCRCapitalAssets=" & IDCRCapitalAssets & _
                                        " GROUP BY R.IDCRCapitalAssets)"
        End If

        If IDCADocRow = 0 Then

            If CLastDepreciAmortizing > Date.FromOADate(2) Then

                ' The summary row takes its date from a row dated at or before the anchor, so
                ' ordering by date and ID puts it ahead of the later rows that the union adds. If
                ' no receipt or movement exists by the anchor, the inner join returns no summary
                ' row.
                SQLCode = "SELECT Y.* FROM (" & _
                            "SELECT X.*, S.DocName AS DName, R2.DepreciationRate AS DRate, S.Quantity AS CQ, S.BaseQuantity AS BQ, S.BasicCost AS BasicCostB, S.BasicCostRef AS BasicCostR, S.DepreciatedCost AS DepreciatedCostB, S.DepreciatedCostRef AS DepreciatedCostR" & _
                            " FROM (CADocRow X " & SQLHelp & _
                                " INNER JOIN " & SQLCode & " S" & _
                                " ON S.IDCADocRow = X.ID) inner join cadocrow R2 on R2.id=S.RateID " & _
                            " union all select r.*, r.docname as DName, r.depreciationrate as DRate, 0, 0, 0, 0, 0, 0 from cadocrow r" & SQLHelp & _
                            " where r.idcrcapitalassets=" & IDCRCapitalAssets & _
                            " and r.docdate>" & SQLDate(CLastDepreciAmortizing, False, False) & _
                            " and (r.docdate<" & SQLDate(DocDate, False, False) & _
                            " or r.docdate=" & SQLDate(DocDate, False, False) & _
                            " and r.docname<>'CDAmortizing')) y order by y.docdate, y.id"
            Else
                ' With no usable anchor, every row of the asset up to DocDate is replayed from the
                ' start, apart from amortization runs.
                SQLCode = "select r.*, r.docname as DName, r.depreciationrate as DRate from cadocrow r" & SQLHelp & _
                        " where r.idcrcapitalassets=" & IDCRCapitalAssets & _
                        " and r.docdate<=" & SQLDate(DocDate, False, False) & _
                        " and r.docname<>'CDAmortizing'" & _
                        " order by r.docdate, r.id"
            End If
        Else

            If CLastDepreciAmortizing > Date.FromOADate(2) Then


                ' Rows are taken only if they come before the given document row. That means
                ' earlier dates except the row itself, or the same date with a lower ID, leaving
                ' out amortization runs of that date.
                SQLCode = "SELECT Y.* FROM (" & _
                            "SELECT X.*, S.DocName AS DName, R2.DepreciationRate AS DRate, S.Quantity AS CQ, S.BaseQuantity AS BQ, S.BasicCost AS BasicCostB, S.BasicCostRef AS BasicCostR, S.DepreciatedCost AS DepreciatedCostB, S.DepreciatedCostRef AS DepreciatedCostR" & _
                            " FROM (CADocRow X" & SQLHelp & _
                            "  INNER JOIN " & SQLCode & " S" & _
                                " ON S.IDCADocRow = X.ID) inner join cadocrow R2 on R2.id=S.RateID " & _
                            " union all select r.*, r.docname as DName, r.depreciationrate as DRate, 0, 0, 0, 0, 0, 0 from cadocrow r" & SQLHelp & _
                            " where r.idcrcapitalassets=" & IDCRCapitalAssets & _
                            " and r.docdate>" & SQLDate(CLastDepreciAmortizing, False, False) & _
                            " and (r.docdate<" & SQLDate(DocDate, False, False) & _
                                " and r.id<>" & IDCADocRow & _
                            " or r.docdate=" & SQLDate(DocDate, False, False) & _
                                " and r.id<" & IDCADocRow & " and r.docname<>'CDAmortizing'))" & _
                            " y order by y.docdate, y.id"

            Else
                ' Same limit to rows that come before the given document row as the anchored
                ' branch, but without a summary row.
                SQLCode = "select r.*, r.docname as DName, r.depreciationrate as DRate from cadocrow r" & SQLHelp & _
                        " where r.idcrcapitalassets=" & IDCRCapitalAssets & _
                        " and (r.docdate<" & SQLDate(DocDate, False, False) & _
                                " and r.id<>" & IDCADocRow & _
                            " or r.docdate=" & SQLDate(DocDate, False, False) & _
                                " and r.id<" & IDCADocRow & " and r.docname<>'CDAmortizing')" & _
                        " order by r.docdate, r.id"
            End If

        End If

        CCADocRowH = SAFConnect.Parent.InitObject(SQLCode)
        ' Depreciation is charged only for months that start on or after the day after the anchor,
        ' because the summary already holds earlier amortization.
        CDepreciationDocDate = Date.FromOADate(CLastDepreciAmortizing.ToOADate() + 1)
        CFoundFirstRecord = True
        With CCADocRowH
            ' The loop ends only when the rows are used up and the first-record flag is set again.
            ' Every row is dated at or before DocDate. So the flag comes back only after all rows
            ' are read, once the month stepping has moved past DocDate. An empty result skips the
            ' loop and returns zeros with True.
            Do While Not (.EOF And CFoundFirstRecord)
                If CFoundFirstRecord Then
                    ' For the summary row, the first month window ends the day after the anchor.
                    ' Example: anchor 31 Jan gives CFirstRegDate 31 Jan, CLastRegDate 1 Jan and
                    ' CDocDate 1 Feb.
                    If CStr(.Field("DName")) = "CDAmortizing" Then
                        CFirstRegDate = Date.FromOADate(CDepreciationDocDate.ToOADate() - 1)
                        CLastRegDate = DateAdd(DateInterval.Month, -1, CDepreciationDocDate)
                    Else
                        ' For a plain first row, the window is that row's calendar month. Example:
                        ' a row on 15 Mar gives CLastRegDate 1 Mar and CDocDate 1 Apr.
                        CFirstRegDate = .Field("DocDate")
                        CLastRegDate = DateAdd(DateInterval.Day, -Day(CFirstRegDate) + 1, CFirstRegDate)
                    End If
                    CBasicCost = 0 : CBasicCostRef = 0
                    CDepreciatedCost = 0 : CDepreciatedCostRef = 0
                    CQuantity = 0
                    CBaseQuantity = 0
                    CDepreciatedCostD = 0 : CDepreciatedCostDRef = 0
                    CDepreciatedCostB = 0 : CDepreciatedCostBRef = 0
                    CDocDate = DateAdd(DateInterval.Month, 1, CLastRegDate)
                    CFoundFirstRecord = False
                End If

                ' Rows dated inside the current window [CLastRegDate, CDocDate) are applied one at
                ' a time. When the next row falls later, or the rows have run out, the else branch
                ' closes the month instead.
                If CFirstRegDate < CDocDate And Not CAmortizingCostBlockFit Then
                    Select Case CStr(.Field("DName"))
                        Case "CDAmortizing"
                            ' The summary row sets the totals directly. It also sets the
                            ' month-start bases: D is the cost that depreciation is charged on,
                            ' and B is the depreciated cost that caps the charge.
                            LastRateOfDepreciationAmortizing = .Field("DRate")
                            CCurrentDepreciationRate = .Field("DRate")
                            CBasicCost = .Field("BasicCostB")
                            CBasicCostRef = .Field("BasicCostR")
                            CDepreciatedCost = .Field("DepreciatedCostB")
                            CDepreciatedCostRef = .Field("DepreciatedCostR")
                            CQuantity = .Field("CQ")
                            CBaseQuantity = .Field("BQ")
                            CDepreciatedCostD = CBasicCost
                            CDepreciatedCostDRef = CBasicCostRef
                            CDepreciatedCostB = CDepreciatedCost
                            CDepreciatedCostBRef = CDepreciatedCostRef

                        ' DepreciationBegin "C" means the change takes part in this month's
                        ' charge, so it also goes into the month-start bases and the rate.
                        ' Otherwise it counts only from the next month, when the bases are copied
                        ' at month close.
                        Case "CDReceipts", "CDRebuilding"

                            CBasicCost = CBasicCost + CDec(.Field("BasicCost"))
                            CBasicCostRef = CBasicCostRef + CDec(.Field("BasicCostRef"))
                            CDepreciatedCost = CDepreciatedCost + CDec(.Field("DepreciatedCost"))
                            CDepreciatedCostRef = CDepreciatedCostRef + CDec(.Field("DepreciatedCostRef"))
                            CQuantity = CQuantity + CDbl(.Field("Quantity"))
                            CBaseQuantity = CBaseQuantity + CDbl(.Field("BaseQuantity"))
                            If CStr(.Field("DepreciationBegin")) = "C" Then
                                CDepreciatedCostD = CDepreciatedCostD + CDec(.Field("BasicCost"))
                                CDepreciatedCostDRef = CDepreciatedCostDRef + CDec(.Field("BasicCostRef"))
                                CDepreciatedCostB = CDepreciatedCostB + CDec(.Field("DepreciatedCost"))
                                CDepreciatedCostBRef = CDepreciatedCostBRef + CDec(.Field("DepreciatedCostRef"))
                                LastRateOfDepreciationAmortizing = .Field("DepreciationRate")
                            End If
                            CCurrentDepreciationRate = .Field("DepreciationRate")

                        ' Mirror of receipts: it removes amounts from the totals and, with "C",
                        ' from this month's bases as well.
                        Case "CDConsumption"

                            CBasicCost = CBasicCost - CDec(.Field("BasicCost"))
                            CBasicCostRef = CBasicCostRef - CDec(.Field("BasicCostRef"))
                            CDepreciatedCost = CDepreciatedCost - CDec(.Field("DepreciatedCost"))
                            CDepreciatedCostRef = CDepreciatedCostRef - CDec(.Field("DepreciatedCostRef"))
                            CQuantity = CQuantity - CDec(.Field("Quantity"))
                            CBaseQuantity = CBaseQuantity - CDec(.Field("BaseQuantity"))

                            If CStr(.Field("DepreciationBegin")) = "C" Then
                                CDepreciatedCostD = CDepreciatedCostD - CDec(.Field("BasicCost"))
                                CDepreciatedCostDRef = CDepreciatedCostDRef - CDec(.Field("BasicCostRef"))
                                CDepreciatedCostB = CDepreciatedCostB - CDec(.Field("DepreciatedCost"))
                                CDepreciatedCostBRef = CDepreciatedCostBRef - CDec(.Field("DepreciatedCostRef"))
                                LastRateOfDepreciationAmortizing = .Field("DepreciationRate")
                            End If
                            CCurrentDepreciationRate = .Field("DepreciationRate")

                        ' A movement changes only the rate. It uses the same rule about taking
                        ' effect this month or next month.
                        Case "CDMovement"
                            If CStr(.Field("DepreciationBegin")) = "C" Then
                                LastRateOfDepreciationAmortizing = .Field("DepreciationRate")
                            End If

                            CCurrentDepreciationRate = .Field("DepreciationRate")
                    End Select

                    ' Tests the row's own DocName, not DName, so the summary row also counts,
                    ' through the receipt or movement it is attached to.
                    Select Case CStr(.Field("DocName"))
                        Case "CDReceipts", "CDMovement"
                            CIDCALastRegRow = .Field("ID")
                    End Select

                    ' Moving to the next row here is the only way the row branch moves forward.
                    ' Reaching the end switches the loop to month stepping for good.
                    .NextRec()
                    If .EOF Then
                        CAmortizingCostBlockFit = True
                    Else
                        CFirstRegDate = .Field("DocDate")
                    End If
                Else
                    ' Months that start before the day after the anchor are rolled forward with no
                    ' charge.
                    If CLastRegDate >= CDepreciationDocDate Then

                        If CDepreciatedCostB > 0 And CDepreciatedCost > 0 Then

                            ' Monthly charge = annual percent rate / 12 / 100 of the month-start
                            ' cost. Example: 12000 at rate 10 gives 100.00. The charge is capped
                            ' by both the month-start and the current depreciated cost, so it
                            ' never goes below zero.
                            CTempCost = Round(CDepreciatedCostD * LastRateOfDepreciationAmortizing / 1200, 2)

                            If CTempCost > CDepreciatedCostB Then
                                CTempCost = CDepreciatedCostB
                            End If

                            If CTempCost > CDepreciatedCost Then
                                CTempCost = CDepreciatedCost
                            End If

                            ' Only months that end on or before DocDate are charged to the
                            ' balance. The charge for the month that contains DocDate stays in
                            ' CTempCost and is returned as DepreciationAmount.
                            If DocDate >= CDocDate Then
                                CDepreciatedCost = CDepreciatedCost - CTempCost
                                CTempCost = 0
                            End If

                        End If

                        ' Same charge, worked out separately for the Ref amounts.
                        If CDepreciatedCostBRef > 0 And CDepreciatedCostRef > 0 Then
                            CTempCostRef = Round(CDepreciatedCostDRef * LastRateOfDepreciationAmortizing / 1200, 2)

                            If CTempCostRef > CDepreciatedCostBRef Then
                                CTempCostRef = CDepreciatedCostBRef
                            End If

                            If CTempCostRef > CDepreciatedCostRef Then
                                CTempCostRef = CDepreciatedCostRef
                            End If

                            If DocDate >= CDocDate Then
                                CDepreciatedCostRef = CDepreciatedCostRef - CTempCostRef
                                CTempCostRef = 0
                            End If

                        End If

                    End If

                    ' Closes the month: this month's totals and current rate become the bases for
                    ' the next month's charge, and the window moves on by one calendar month.
                    LastRateOfDepreciationAmortizing = CCurrentDepreciationRate
                    CDepreciatedCostD = CBasicCost
                    CDepreciatedCostDRef = CBasicCostRef
                    CDepreciatedCostB = CDepreciatedCost
                    CDepreciatedCostBRef = CDepreciatedCostRef
                    CLastRegDate = CDocDate
                    CDocDate = DateAdd(DateInterval.Month, 1, CDocDate)
                End If

                ' Once the new window starts after DocDate, no further month can be charged, so
                ' the flag lets the loop stop at end of rows.
                If DocDate < CLastRegDate Then
                    CFoundFirstRecord = True
                End If
            Loop
        End With

        CCADocRowH = Nothing

        BasicCost = CBasicCost
        BasicCostRef = CBasicCostRef
        DepreciatedCost = CDepreciatedCost
        DepreciatedCostRef = CDepreciatedCostRef
        ' The returned rate is the latest one from any applied row, even if that row did not yet
        ' take effect for depreciation.
        DepreciationRate = CCurrentDepreciationRate
        ' Holds the charge for the month in progress at DocDate, or 0 if that month's charge was
        ' already taken off or none was due.
        DepreciationAmount = CTempCost
        DepreciationAmountRef = CTempCostRef
        Quantity = CQuantity
        IDCALastRegRow = CIDCALastRegRow
        Return True

' The error target sits after the Return, so it is reached only on failure and the function ends
' with False.
L_Exit:


    End Function

End Module
