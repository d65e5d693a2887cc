' Helpers for currency rates and conversion, SQL literal formatting, quote-aware text search,
' mapping document names to table, row, ID-field and system names, and date-based calculations.
' Database reads go through mSAFConnect.Parent.InitObject with a SQL string, and the result is
' read with EOF and Field. Convert calls CurRate to express its result in the base currency named
' by the GRCurrency/BaseCurrency option. Option Compare Text makes every = comparison and Select
' Case in this file case-insensitive, so the name mappers match labels such as "DDOrder" or
' "BDBookingRep" whatever case the input has.
Option Compare Text
Imports SAFTypeLib
Partial Public Module SAFServFunctions

    ''' <summary>
    ''' Returns 0 when the currency ID has no GRCurrency row, otherwise its FixedRate. A dated rate
    ''' replaces it only when a RateDate other than the #1/1/1900# default is passed and
    ''' DivThreshold is nonzero.
    ''' </summary>
    Public Function CurRate(ByVal mSAFConnect As ISAFConnect, ByVal curID As Integer, Optional ByVal RateDate As Date = #1/1/1900#) As Double
        Dim rs As ISAFObject

        CurRate = 0
        rs = mSAFConnect.Parent.InitObject("SELECT DivThreshold, FixedRate FROM GRCurrency WHERE ID = " & CStr(curID))
        With rs
            If Not .EOF Then
                CurRate = CDbl(.Field("FixedRate"))
                If RateDate <> #1/1/1900# AndAlso CDec(.Field("DivThresHold")) <> 0 Then
                    rs = Nothing
                    ' Needs a GRCurValue row whose ChangeDate equals RateDate exactly; if there is
                    ' none, the FixedRate already read stays the result.
                    rs = mSAFConnect.Parent.InitObject("SELECT ConversionRate FROM GRCurValue WHERE IDGRCurrency = " & CStr(curID) & " AND ChangeDate = " & SQLDate(RateDate, False, False))
                    With rs
                        If Not .EOF Then
                            CurRate = CDbl(.Field("ConversionRate"))
                        End If
                    End With
                End If
            End If
        End With
        rs = Nothing
    End Function

    ''' <summary>
    ''' Amount times Rate1, divided by Rate2 only when RefAmount is True and Rate2 is nonzero, then
    ''' rounded to 2 decimals. Example: Amount 10, Rate1 2.5, Rate2 4, RefAmount True gives 25 / 4 =
    ''' 6.25.
    ''' </summary>
    Function ConvertWithRates(ByVal Amount As Decimal, ByVal Rate1 As Double, Optional ByVal Rate2 As Double = 0, Optional ByVal RefAmount As Boolean = False, Optional ByVal IsTriangulation As Boolean = False) As Decimal
        'RefAmount=True -> "Amount" is foreign; convert to domestic currency; RefAmount=False -> "Amount" is domestic, convert to foreign
        Dim conv As Double
        ' A zero first rate counts as 1, so the amount passes through unscaled instead of becoming
        ' 0.
        If Rate1 = 0 Then
            'fix for Denmark
            Rate1 = 1
        End If
        If Rate2 = 0 Then
            conv = CDbl(Amount) * Rate1
        Else
            conv = CDbl(Amount) * Rate1
            If RefAmount Then conv = conv / Rate2
        End If
        ConvertWithRates = CDec(conv / 100.0) * 100
        ConvertWithRates = Round(ConvertWithRates, 2)
    End Function

    ''' <summary>
    ''' Returns Amount times the currency's rate, and through RefAmount the same value divided by
    ''' the base currency's rate on ConvDate. Example: Amount 100, rate 1.95, base rate 1 gives 195
    ''' for both.
    ''' </summary>
    Public Function Convert(ByVal mSAFConnect As ISAFConnect, _
                            ByVal curID As Integer, _
                            ByVal ConvDate As Date, _
                            ByVal Amount As Decimal, _
                            Optional ByRef RefAmount As Decimal = 0) As Decimal
        Dim Crs As Double
        Dim f As Double
        Dim rs As ISAFObject

        ' Both outputs start as the unconverted Amount, which is what is returned when the
        ' currency ID is not found.
        Convert = Amount
        RefAmount = Amount

        rs = mSAFConnect.Parent.InitObject("SELECT DivThreshold, FixedRate FROM GRCurrency WHERE ID=" & CStr(curID))
        With rs
            If Not .EOF Then
                Crs = CDbl(.Field("FixedRate"))

                ' Unlike CurRate, the dated GRCurValue rate is looked up whenever DivThreshold is
                ' nonzero, for any ConvDate, and FixedRate is kept when no row matches that exact
                ' date.
                If CDec(.Field("DivThresHold")) <> 0 Then
                    rs = Nothing
                    rs = mSAFConnect.Parent.InitObject("SELECT ConversionRate FROM GRCurValue WHERE IDGRCurrency=" & CStr(curID) & " AND ChangeDate=" & SQLDate(ConvDate, False, False))
                    With rs
                        If Not .EOF Then
                            Crs = CDbl(.Field("ConversionRate"))
                        End If
                    End With
                End If
            Else
                rs = Nothing
                Exit Function
            End If
        End With
        rs = Nothing

        f = CDbl(Amount) * Crs

        ' The base currency's ID comes from the option value, and CurRate uses its dated rate only
        ' if that currency also has a nonzero DivThreshold.
        RefAmount = f / CurRate(mSAFConnect, CInt(mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency")), ConvDate)
        Convert = CDec(f)

    End Function

    ''' <summary>
    ''' ISAFParams values are turned into text through ParamsValue; anything else goes through CStr,
    ''' so the decimal separator follows the current culture until it is replaced below.
    ''' </summary>
    Public Function SQLDouble(ByVal Num As Object) As String
        Dim st As String = ""
        Dim i As Integer

        If TypeOf Num Is ISAFParams Then
            st = ParamsValue(CType(Num, SAFTypeLib.ISAFParams))
        Else
            st = CStr(Num)
        End If
        'we have to replace the coma by dot, to avoid errors in SQL-Server (especially when defining Triggers)
        i = InStr(st, ",")
        ' Only the first comma becomes a dot, e.g. "1234,56" becomes "1234.56".
        If i > 0 Then
            st = Left(st, i - 1) & "." & Mid(st, i + 1)
        End If

        SQLDouble = st
    End Function

    Public Function InWhereStr(ByVal pOrigStr As String, ByVal pSearch As String, Optional ByVal pStart As Integer = 1) As Integer
        'this function should return the position in pOrigStr where the search string appears, ignoring the sub-strings
        'which appear in \" or \' or other delimiters and should consider pStart from where one should search.
        Dim lPos As Integer, lPos1 As Integer
        Dim spltStr() As String
        Dim i As Integer

        InWhereStr = 0
        ' An empty source gives 0, and an empty search string gives pStart without any search.
        If pOrigStr.Length = 0 Then
            InWhereStr = 0
            Exit Function
        ElseIf Len(pSearch) = 0 Then
            InWhereStr = pStart
            Exit Function
        End If

        'search for the first occurence
        lPos = InStr(pStart, pOrigStr, pSearch, CompareMethod.Text)

        If lPos > 0 Then
            ' Splitting on double quotes makes even-indexed pieces lie outside quotes and
            ' odd-indexed ones inside. Single quotes are examined only when there are fewer than
            ' two double quotes.
            spltStr = Split(pOrigStr, """")
            'set the start pos verify if out position appears before any quote
            lPos1 = 1
            ' With two or more double quotes, piece i starts at lPos1 + i, because lPos1 sums only
            ' piece lengths and the i quote characters before it are added here.
            If UBound(spltStr) > 1 Then
                For i = 0 To UBound(spltStr)
                    ' Example: a"b"b searching b gives pieces a, b, b. The first match at 3 falls
                    ' in odd piece 1, so the search restarts at 5 and that match falls in even
                    ' piece 2, giving 5.
                    If lPos >= lPos1 + i And lPos < lPos1 + Len(spltStr(i)) + i Then
                        'out specified starting position is in between, verify if the initial string was odd or it is the last one is even
                        If i Mod 2 = 0 Or i = UBound(spltStr) Then
                            'in this case we found the specified string appears between qutes
                            InWhereStr = lPos
                            ' If the loop finishes without finding a match in an even or last
                            ' piece, the result stays 0.
                            Exit For
                        Else
                            'we have found the string between two quotes, look for the occurence after the quote
                            lPos = InStr(lPos1 + Len(spltStr(i)) + i + 1, pOrigStr, pSearch, CompareMethod.Text)
                        End If
                    End If
                    lPos1 = lPos1 + Len(spltStr(i))
                Next i
            Else
                ' Here lPos1 counts the delimiter itself, adding 1 per piece, so piece i starts
                ' exactly at lPos1.
                spltStr = Split(pOrigStr, "'")
                If UBound(spltStr) > 1 Then
                    For i = 0 To UBound(spltStr)
                        'we will determine if the initial position is in this substring
                        If lPos >= lPos1 And lPos < lPos1 + Len(spltStr(i)) Then
                            If i Mod 2 = 0 Or i = UBound(spltStr) Then
                                InWhereStr = lPos
                                Exit For
                            Else
                                'we have found the string between two quotes, look for the string occurence after the quote
                                lPos = InStr(lPos1 + Len(spltStr(i)) + 1, pOrigStr, pSearch, CompareMethod.Text)
                            End If

                        End If
                        lPos1 = lPos1 + Len(spltStr(i)) + 1
                    Next i

                Else
                    ' With fewer than two quotes of either kind, the first match from pStart is
                    ' returned unchanged.
                    InWhereStr = lPos
                End If
            End If
        Else
            InWhereStr = 0
        End If
    End Function

    ''' <summary>
    ''' The result is the upper-cased, trimmed name plus "Row" unless listed below, e.g. " sdorder"
    ''' gives "SDORDERRow".
    ''' </summary>
    Public Function GetRowName(ByVal DocName As String) As String
        Dim res As String = ""
        res = UCase(Trim(DocName))

        ' Names already ending in ROW, in any case, are returned upper-cased without another
        ' suffix.
        If Right(res, 3) = "ROW" Then
            'special cases
            GetRowName = res
            Exit Function
        End If

        Select Case res
            Case "SDCONSIGNMD", "PDRECEIPTD", "DDMOVEMENT", "DDCOSTINVD", "SDEXPENSED", "DDPRODUCTION"
                GetRowName = "DDStoreDRow"

            Case "VDBANK", "VDCASH", "VDBALANCEDOC"
                GetRowName = "VDVoucherRow"

            Case "CADOCUMENT", "CDAMORTIZING", "CDCONSUMPTION", "CDMOVEMENT", "CDREBUILDING", "CDRECEIPTS"
                GetRowName = "CADocRow"

            ' Option Compare Text lets this mixed-case label match the upper-cased res, as it does
            ' for the labels below it.
            Case "DDOrder"
                GetRowName = "PDOrderRow"

            Case "WDocument", "WDAccount", "WDHoldback", "WDPayout"
                GetRowName = "WDocumentRow"

            Case "WPTaxRetINF1_09"
                GetRowName = "WPTaxRetINF1Row_09"

            Case "GDDPurchase"
                GetRowName = "GDDraftRow"

            Case Else
                GetRowName = res & "Row"
        End Select
    End Function

    ''' <summary>
    ''' Maps document variants to the table that stores them. Names with no mapping are returned
    ''' exactly as passed, not upper-cased or trimmed.
    ''' </summary>
    Public Function GetTableName(ByVal TableName As String) As String
        ' Any runtime error skips the failing statement, so a fault here does not stop the caller.
        On Error Resume Next
        If UCase(TableName) = "VDCASH" Or UCase(TableName) = "VDBANK" Or UCase(TableName) = "VDBALANCEDOC" Then
            GetTableName = "VDVoucher"
            Exit Function
        End If
        If UCase(TableName) = "DDPRODUCTION" Then
            GetTableName = "DDMovement"
            Exit Function
        End If
        If UCase(TableName) = "CDAMORTIZING" Or UCase(TableName) = "CDCONSUMPTION" Or UCase(TableName) = "CDMOVEMENT" Or UCase(TableName) = "CDREBUILDING" Or UCase(TableName) = "CDRECEIPTS" Then
            GetTableName = "CADocument"
            Exit Function
        End If
        If UCase(TableName) = "WDACCOUNT" Or UCase(TableName) = "WDHOLDBACK" Or UCase(TableName) = "WDPAYOUT" Then
            GetTableName = "WDocument"
            Exit Function
        End If
        ' UCase gives all capitals, but Option Compare Text still makes this mixed-case literal
        ' match.
        If UCase(TableName) = "BDBookingRep" Then
            GetTableName = "BDBookingO"
            Exit Function
        End If
        If UCase(TableName) = "DDORDER" Then
            GetTableName = "PDORDER"
            Exit Function
        End If
        If UCase(TableName) = "ERDISABILITY" Then
            GetTableName = "WRDISABILITY"
            Exit Function

        End If
        If UCase(TableName) = "BDBookingRep" Then
            GetTableName = "BDBookingO"
            Exit Function
        End If
        If UCase(TableName) = "ERHOLIDAY" Then
            GetTableName = "WRHOLIDAY"
            Exit Function
        End If
        If UCase(TableName) = "ERJOB" Then
            GetTableName = "WRJOB"
            Exit Function
        End If
        If UCase(TableName) = "ERPAYACCOUNT" Then
            GetTableName = "WRPAYACCOUNT"
            Exit Function

        End If
        If UCase(TableName) = "ERPERSON" Then
            GetTableName = "WRPERSON"
            Exit Function

        End If
        If UCase(TableName) = "ERPERSONDISABILITY" Then
            GetTableName = "WRPERSONDISABILITY"
            Exit Function
        End If
        If UCase(TableName) = "ERPERSONVACATION" Then
            GetTableName = "WRPERSONVACATION"
            Exit Function
        End If
        If UCase(TableName) = "ERPERSONVBALANCE" Then
            GetTableName = "WRPERSONVBALANCE"
            Exit Function
        End If
        If UCase(TableName) = "GDDPurchase" Then
            GetTableName = "GDDraft"
            Exit Function
        End If
        If UCase(TableName) = "SDExpenseD" Then
            GetTableName = "SDConsignmD"
            Exit Function
        End If
        If UCase(TableName) = "WRPosition" Then
            GetTableName = "ERPosition"
            Exit Function
        End If
        If UCase(TableName) = "WRDivision" Then
            GetTableName = "ERDivision"
            Exit Function
        End If
        GetTableName = TableName
    End Function

    ''' <summary>
    ''' Variants stored in a shared table use that table's foreign-key name. Other names become "ID"
    ''' plus the upper-cased name, e.g. "sdinvoice" gives "IDSDINVOICE".
    ''' </summary>
    Public Function GetIDFieldName(ByVal DocName As String) As String
        Dim res As String = ""
        res = UCase(Trim(DocName))

        Select Case res
            Case "SDCONSIGNMD", "PDRECEIPTD", "DDMOVEMENT", "DDCOSTINVD", "SDEXPENSED", "DDPRODUCTION"
                GetIDFieldName = "IDGDocument"
            Case "CADOCUMENT", "CDAMORTIZING", "CDCONSUMPTION", "CDMOVEMENT", "CDREBUILDING", "CDRECEIPTS"
                GetIDFieldName = "IDCADocument"
            Case "DDOrder"
                GetIDFieldName = "IDPDOrder"
            Case "WDocument", "WDAccount", "WDHoldback", "WDPayout"
                GetIDFieldName = "IDWDocument"
            Case "GDDPurchase"
                GetIDFieldName = "IDGDDraft"
            Case Else
                GetIDFieldName = "ID" & res
        End Select
    End Function

    ''' <summary>
    ''' Returns the module name for a document. Any name not listed, including VDCASH, VDBANK and
    ''' VDBALANCEDOC, gives an empty string.
    ''' </summary>
    Public Function GetSysName(ByVal DocName As String) As String
        Dim res As String = ""
        res = UCase(Trim(DocName))
        GetSysName = ""
        Select Case res
            Case "SDORDER", "SDINVOICE"
                GetSysName = "SALES"
            Case "PDORDER", "PDINVOICE"
                GetSysName = "PURCHASE"
            Case "VDVOUCHER"
                GetSysName = "BANK"
            Case "BDBOOKINGO"
                GetSysName = "BOOKINGORDER"
            Case "SDCONSIGNMD", "PDRECEIPTD", "DDMOVEMENT", "DDCOSTINVD", "SDEXPENSED", "DDPRODUCTION", "DDOrder"
                GetSysName = "STORE"
            Case "CADOCUMENT", "CDAMORTIZING", "CDCONSUMPTION", "CDMOVEMENT", "CDREBUILDING", "CDRECEIPTS"
                GetSysName = "CAPITALASSETS"
            Case "WDocument", "WDAccount", "WDHoldback", "WDPayout"
                GetSysName = "WAGES"
            Case "GDDPurchase"
                GetSysName = "PURCHASE"
        End Select
    End Function

    ''' <summary>
    ''' Reads the latest DocDate strictly before DocDate from the table named by BalanceName. A
    ''' failed query gives 0, so callers can get Nothing, the field value or 0.
    ''' </summary>
    Public Function GetBalanceDate(ByRef mSAFConnect As ISAFConnect, ByVal DocDate As Date, ByVal BalanceName As String) As Object
        On Error GoTo Err_
        GetBalanceDate = Nothing

        With mSAFConnect.Parent.InitObject("SELECT MAX(DocDate) AS DDate FROM " & BalanceName & " WHERE DocDate<" & SQLDate(DocDate))
            If Not .EOF Then
                GetBalanceDate = .Field("DDate")
            End If
        End With

        Exit Function
Err_:
        GetBalanceDate = 0
    End Function

    ''' <summary>
    ''' A zero Amount, or a pDate whose OLE date value is 0, jumps to the end and returns 0.
    ''' </summary>
    Function ComputePenalty(ByVal Amount As Double, ByVal pDate As Date, Optional ByVal PromptDate As Date = Nothing, Optional ByVal PenaltyPercent As Double = 0, Optional ByVal IDGDPrompDate As Integer = 0, Optional ByRef mSAFConnect As ISAFConnect = Nothing) As Double
        On Error GoTo Err_
        If Amount = 0 Or pDate.ToOADate() = 0 Then GoTo Err_

        If IDGDPrompDate <> 0 And Not mSAFConnect Is Nothing Then
            With mSAFConnect.Parent.InitObject("SELECT * FROM GRTermPayment WHERE ID=" & IDGDPrompDate)
                If Not .EOF Then
                End If

            End With
        ElseIf PromptDate <> #1/1/1900# AndAlso PenaltyPercent <> 0 Then
            If pDate > PromptDate Then
                ' Days past PromptDate times PenaltyPercent of Amount, e.g. 1000 at 0.1 percent
                ' for 10 days late gives 10.
                ComputePenalty = DateDiff(DateInterval.Day, PromptDate, pDate) * (Amount * PenaltyPercent / 100.0)
            Else
                ComputePenalty = 0
            End If
        End If
' Normal flow also falls into this label, and the value already set is returned.
Err_:
    End Function

    ''' <summary>
    ''' Counts Monday to Friday dates from Date1 to Date2, both ends included. Whole weeks add 5
    ''' each, and the remaining days are checked one by one.
    ''' </summary>
    Function ComputeWDays(ByVal Date1 As Date, ByVal Date2 As Date) As Integer
        Dim dd As Date, nw As Integer, res As Integer
        On Error GoTo Err_

        ' Example: Date1 a Monday and Date2 the Wednesday after next (9 days) gives nw 1, res 5,
        ' then Monday to Wednesday adds 3, for 8.
        nw = (CLng(Date2.ToOADate()) - CLng(Date1.ToOADate())) \ 7
        dd = Date.FromOADate(CLng(Date1.ToOADate()) + nw * 7)
        res = nw * 5
        While dd <= Date2
            ' With Monday as first day, Weekday returns 1 to 5 for Monday to Friday and 6 or 7 for
            ' the weekend.
            If Weekday(dd, FirstDayOfWeek.Monday) < 6 Then
                res += 1
            End If
            dd = Date.FromOADate(dd.ToOADate + 1)
        End While

        ComputeWDays = res

        Exit Function
' An error leaves the function unassigned, so it returns 0. When Date2 is before Date1, the result
' is 0 or negative, e.g. -5 for ten days back.
Err_:

        Exit Function
    End Function

    ''' <summary>
    ''' Returns the IDEREmployee linked to the connection's current user, or 0 when that user has no
    ''' SAFUser row.
    ''' </summary>
    Public Function GetEmployeeID(ByRef mSAFConnect As ISAFConnect) As Integer
        GetEmployeeID = 0

        With mSAFConnect.Parent.InitObject("SELECT IDEREmployee FROM SAFUser WHERE ID=" & mSAFConnect.UserID)
            If Not .EOF Then
                GetEmployeeID = .Field("IDEREmployee")
            End If
        End With
    End Function

End Module
