' Closes accounting periods module by module, and also holds small helpers for files, categories,
' SQL execution and balances. ClosePeriod is the main path. For the Booking system it first calls
' itself for each other module whose DateFixed option lags the close date, then certifies
' outstanding bookings and stores Booking's new DateFixed. For any other module it certifies that
' module's GDocument rows, stores its DateFixed and, for Store and Bank, recomputes balances. All
' steps share the ISAFConnect passed in, all dialogs go through CallBack, and Option Compare Text
' makes the system-name comparisons case-insensitive.
Option Compare Text

Imports SAFTypeLib
Imports System.IO

Partial Public Module SAFServFunctions
#Region " Closure "
    ''' <summary>
    ''' Returns True only when the system named in Params is closed up to CloseDate. False means the
    ''' close was refused by the user, stopped by a failing module, given an unknown name, or hit an
    ''' error: On Error jumps to the end and leaves the False set below.
    ''' </summary>
    Private Function ClosePeriod(ByRef Params As ISAFParams) As Boolean
        Dim pErr As safStrings
        Dim pPartCondition As String = ""
        Dim pObj As ISAFObject, pCheckObj As ISAFObject
        Dim pSAFConnect As ISAFConnect
        Dim pParams As ISAFParams
        Dim pSystemName As String = ""
        If Not mStringsLoaded Then LoadSAFStrings()
        ClosePeriod = False

        On Error GoTo Err
        pSAFConnect = ParamsValue(Params, "SAFConnect")
        SAFLang = pSAFConnect.Attributes(8)
        pSystemName = ParamsValue(Params, "SystemName")

        ' A module is never closed past what Booking has already fixed. If Booking's DateFixed is
        ' later than CloseDate, the module counts as closed and nothing changes. Example: Booking
        ' stored 45000 and CloseDate converts to 44990; 45000 > 44990, so True is returned at
        ' once.
        If pSystemName <> "Booking" Then
            If CInt(pSAFConnect.GetOption(0, "DateFixed", "Booking", 0)) > CDate(ParamsValue(Params, "CloseDate")).ToOADate Then
                ClosePeriod = True
                Exit Function
            End If
        End If


        ' Before Booking itself is fixed, each module whose DateFixed is earlier than CloseDate is
        ' closed by calling this function again, with SystemName rewritten in the shared Params.
        ' The first module that fails makes the whole call return False, so Booking's DateFixed is
        ' not advanced past a module left open. The local pSystemName still holds Booking, so this
        ' branch carries on after each call, while Params keeps the last module name written.
        If pSystemName = "Booking" Then
            'Kontrola uzavirek ostatnich modulu
            'Sklad
            If CInt(pSAFConnect.GetOption(0, "DateFixed", "Store", 0)) < CDate(ParamsValue(Params, "CloseDate")).ToOADate Then
                ParamsValue(Params, "SystemName") = "Store"
                If ClosePeriod(Params) = False Then Exit Function
            End If
            'Banka pokladna
            If CInt(pSAFConnect.GetOption(0, "DateFixed", "Bank", 0)) < CDate(ParamsValue(Params, "CloseDate")).ToOADate Then
                ParamsValue(Params, "SystemName") = "Bank"
                If ClosePeriod(Params) = False Then Exit Function
            End If
            'Objednavky
            If CInt(pSAFConnect.GetOption(0, "DateFixed", "Purchase", 0)) < CDate(ParamsValue(Params, "CloseDate")).ToOADate Then
                ParamsValue(Params, "SystemName") = "Purchase"
                If ClosePeriod(Params) = False Then Exit Function
            End If
            'Vydane fak
            If CInt(pSAFConnect.GetOption(0, "DateFixed", "Sales", 0)) < CDate(ParamsValue(Params, "CloseDate")).ToOADate Then
                ParamsValue(Params, "SystemName") = "Sales"
                If ClosePeriod(Params) = False Then Exit Function
            End If
            'Majetek
            If CInt(pSAFConnect.GetOption(0, "DateFixed", "CapitalAssets", 0)) < CDate(ParamsValue(Params, "CloseDate")).ToOADate Then
                ParamsValue(Params, "SystemName") = "CapitalAssets"
                If ClosePeriod(Params) = False Then Exit Function
            End If
            'Vyrobni zakazky
            If CInt(pSAFConnect.GetOption(0, "DateFixed", "BookingOrder", 0)) < CDate(ParamsValue(Params, "CloseDate")).ToOADate Then
                ParamsValue(Params, "SystemName") = "BookingOrder"
                If ClosePeriod(Params) = False Then Exit Function
            End If
            'Mzdy
            If CInt(pSAFConnect.GetOption(0, "DateFixed", "Wages", 0)) < CDate(ParamsValue(Params, "CloseDate")).ToOADate Then
                ParamsValue(Params, "SystemName") = "Wages"
                If ClosePeriod(Params) = False Then Exit Function
            End If

            'Kontrola neucetnich dokladu
            pErr = safStrings.str_systemAccounting
            ' Bookings dated strictly before CloseDate that are still uncertified must be
            ' certified, with the user's consent, before closing; answering No returns False.
            pObj = pSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM BBooking WHERE IsCertified=0 AND DealDate<" & SQLDate(ParamsValue(Params, "CloseDate"), False, False))
            If CInt(pObj.Field("C")) > 0 Then
                If CallBack.MsgBox(77, SStr(safStrings.str_askCertifyBookings, SStr(pErr), CStr(ParamsValue(Params, "CloseDate"))), SAFMsgBoxStyle.sbsYesNo) = SAFMsgBoxResult.sbrYes Then
                    ' Certifies all such bookings in one statement without a transaction, then
                    ' asks the UI to repaint.
                    pSAFConnect.ExecuteSQL("UPDATE BBooking SET IsCertified=1 WHERE IsCertified=0 AND DealDate<" & SQLDate(ParamsValue(Params, "CloseDate"), False, False), SQLExecuteEnum.SQLEXEC_NOTRANS)
                    CallBack.Notify(77, enuSAFNotifies.sntRepaint)
                Else
                    Exit Function
                End If
            End If
            pObj = Nothing
            'uzavri uctovani
            pSAFConnect.SetOption(0, "DateFixed", "Booking", CDate(ParamsValue(Params, "CloseDate")).ToOADate)
            ClosePeriod = True
            Exit Function
        End If


        'jinom systemy nez uctovani
        If pSystemName = "BookingOrder" Then
            pPartCondition = "RefType = 'BDBookingO'"
            pErr = safStrings.str_systemAccounting
        ElseIf pSystemName = "Store" Then
            pPartCondition = "RefType In ('DDCostInvD', 'DDMovement', 'PDReceiptD', 'SDConsignmD')"
            pErr = safStrings.str_systemStore
        ElseIf pSystemName = "Bank" Then
            pPartCondition = "RefType = 'VDVoucher'"
            pErr = safStrings.str_systemBank
        ElseIf pSystemName = "CapitalAssets" Then
            pPartCondition = "RefType = 'CADocument'"
            pErr = safStrings.str_systemCA
        ElseIf pSystemName = "Purchase" Then
            pPartCondition = "RefType In ('PDOrder','PDInvoice','GDDraft')"
            pErr = safStrings.str_systemPurchase
        ElseIf pSystemName = "Sales" Then
            pPartCondition = "RefType In ('SDInvoice','SDOrder','GUDocument')"
            pErr = safStrings.str_systemSales
        ElseIf pSystemName = "Wages" Then
            pPartCondition = "RefType In ('WDocument')"
            pErr = safStrings.str_systemWages
        Else
            Exit Function
        End If


        'kontrola neucetnich dokladu
        pObj = pSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM GDocument WHERE IsCertified=0 AND DealDate < " & SQLDate(ParamsValue(Params, "CloseDate"), False, False) & " AND " & pPartCondition)
        If CInt(pObj.Field("C")) > 0 Then
            'existuji neucetni doklady, je nutne se zeptat na zauctovani
            'kontrola na rezervace
            pCheckObj = pSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM GDocument WHERE IsCertified=0 AND DealState<>'' AND DealDate < " & SQLDate(ParamsValue(Params, "CloseDate"), False, False) & " AND " & pPartCondition)
            If CInt(pCheckObj.Field("C")) > 0 Then
                'doklady s rezervovaným zbožím nelze automaticky označit jako proúčtované
                'nejsou tudíž započítány ve váze zboží a chybí tedy v rozvaze
                CallBack.MsgBox(77, SStr(safStrings.str_askExistsReserved))
                Exit Function
            Else
                If CallBack.MsgBox(77, SStr(safStrings.str_askCertifyDocs, SStr(pErr), CStr(ParamsValue(Params, "CloseDate"))), SAFMsgBoxStyle.sbsYesNo) = SAFMsgBoxResult.sbrYes Then
                    CallBack.Notify(77, enuSAFNotifies.sntMessage, , 4)
                    ' Certifies all of the module's remaining uncertified documents before
                    ' CloseDate in one statement.
                    pSAFConnect.ExecuteSQL("UPDATE GDocument SET IsCertified = 1 WHERE IsCertified=0 AND DealDate < " & SQLDate(ParamsValue(Params, "CloseDate"), False, False) & " AND " & pPartCondition)
                    CallBack.Notify(77, enuSAFNotifies.sntRepaint)
                Else
                    'Uzivatel se nerozhodl
                    'Nic se nestane
                    Exit Function
                End If
            End If
        Else
            CallBack.Notify(77, enuSAFNotifies.sntMessage, , 3)
        End If
        ' The new DateFixed is written before the balances are recomputed, so if a balance
        ' computation raises an error the module stays fixed even though the function returns
        ' False.
        pSAFConnect.SetOption(0, "DateFixed", CStr(ParamsValue(Params, "SystemName")), CDate(ParamsValue(Params, "CloseDate")).ToOADate)
        ' A fresh parameter set carries CallBack and the close date to the balance objects; the
        ' incoming Params are not passed on.
        pParams = pSAFConnect.Parent.newISAFParams
        ParamsValue(pParams, "CallBack") = CallBack
        ParamsValue(pParams, "Date") = ParamsValue(Params, "CloseDate")
        Select Case CStr(ParamsValue(Params, "SystemName"))
            Case "Store"
                pObj = pSAFConnect.Parent.NewObject("DBalanceStore")
                pObj.Execute("ComputeBalance", pParams)
                CallBack.Notify(77, enuSAFNotifies.sntRepaint)
                CallBack.Notify(77, enuSAFNotifies.sntRepaint)

            Case "Bank"
                pObj = pSAFConnect.Parent.NewObject("VBalanceBank")
                pObj.Execute("ComputeBalance", pParams)
                CallBack.Notify(77, enuSAFNotifies.sntRepaint)
                pObj = pSAFConnect.Parent.NewObject("VBalanceCash")
                ' Resets Date before pParams is reused, so the cash balance is computed for
                ' CloseDate whatever the bank computation left in it.
                ParamsValue(pParams, "Date") = ParamsValue(Params, "CloseDate")
                pObj.Execute("ComputeBalance", pParams)
                CallBack.Notify(77, enuSAFNotifies.sntRepaint)

            Case Else
                CallBack.Notify(77, enuSAFNotifies.sntRepaint)
                CallBack.Notify(77, enuSAFNotifies.sntRepaint)
        End Select
        CallBack.Notify(77, enuSAFNotifies.sntRepaint)
        ClosePeriod = True
Err:
    End Function

    ''' <summary>
    ''' Writes pBinData to pFileName, overwriting any existing file. sBinary expects a Byte array,
    ''' and sString writes the value as UTF-8 text. Returns False on any error, including a failed
    ''' cast, and also for an unrecognized mode without writing anything.
    ''' </summary>
    Public Function Bin2File(ByVal pFileName As String, ByVal pBinData As Object, Optional ByVal ReadMode As ReadMode = ReadMode.sBinary) As Boolean
        On Error GoTo Err
        If ReadMode = ReadMode.sBinary Then
            Dim pArray() As Byte
            pArray = CType(pBinData, Byte())
            IO.File.WriteAllBytes(pFileName, pArray)
            Bin2File = True
        ElseIf ReadMode = ReadMode.sString Then
            Dim sw As StreamWriter
            ' Encoding.UTF8 writes a byte order mark, which lets File2Bin's string mode recognize
            ' the file as UTF-8 when it reads it back.
            sw = New StreamWriter(pFileName, False, System.Text.Encoding.UTF8)
            sw.Write(pBinData)
            sw.Close()
            Bin2File = True
        End If
Err:
    End Function

    ''' <summary>
    ''' Reads pFileName back as a Byte array (sBinary) or as a string (sString); returns Nothing on
    ''' any error or for an unrecognized mode.
    ''' </summary>
    Public Function File2Bin(ByVal pFileName As String, Optional ByVal ReadMode As ReadMode = ReadMode.sBinary) As Object
        On Error GoTo Err
        If ReadMode = ReadMode.sBinary Then
            Dim fs As FileStream
            Dim pArray() As Byte
            fs = File.OpenRead(pFileName)
            ' An upper bound of Length - 1 gives an array exactly as long as the file; an empty
            ' file gives a zero-length array.
            ReDim pArray(CInt(fs.Length) - 1)
            fs.Read(pArray, 0, CType(fs.Length, Int32))
            fs.Close()
            File2Bin = pArray
        ElseIf ReadMode = ReadMode.sString Then
            Dim sr As StreamReader
            ' The system default code page is used only when the file has no byte order mark.
            sr = New StreamReader(pFileName, System.Text.Encoding.Default, True)
            File2Bin = sr.ReadToEnd
            sr.Close()
        End If
Err:
    End Function

#End Region
#Region "Category"
    ''' <summary>
    ''' Returns True when item ID may be given category CatID. The query looks for any other
    ''' relation row of the same item whose category shares CatID's non-empty Category group, and
    ''' only when none is found is the result True. The pair (ID, CatID) itself is excluded, so an
    ''' existing assignment does not conflict with itself. With TableName Foo the query reads FooCat
    ''' and FooCatRel, joined on IDFoo and IDFooCat. A CatID with an empty Category always passes.
    ''' There is no error handler, so query failures reach the caller.
    ''' </summary>
    Public Function CheckCategory(ByRef mSAFConnect As ISAFConnect, ByVal TableName As String, ByVal ID As Integer, ByVal CatID As Integer) As Boolean
        Dim pObj As ISAFObject
        With mSAFConnect.Parent
            pObj = .InitObject("SELECT REL.ID" & _
                               " FROM " & TableName & "Cat C, " & TableName & "Cat CNew" & _
                               ", " & TableName & "CatRel REL" & _
                               " WHERE REL.ID" & TableName & "=" & ID & _
                                       " AND C.ID=REL.ID" & TableName & "Cat" & _
                                       " AND CNew.ID=" & CatID & _
                                       " AND CNew.Category=C.Category" & _
                                       " AND CNew.Category<>''" & _
                                   " AND NOT(REL.ID" & TableName & "=" & ID & " AND REL.ID" & TableName & "Cat=" & CatID & ")" _
                               , , , , SAFRecordSetType.srsAlias)
        End With
        If pObj.EOF Then CheckCategory = True
        pObj = Nothing

    End Function
#End Region
    ''' <summary>
    ''' Runs SQLString through ExecuteSQL and returns True. A blank or whitespace-only string
    ''' returns False without executing anything, and so does any error. An Options value of 0 calls
    ''' ExecuteSQL without options, leaving the choice to its own default.
    ''' </summary>
    Public Function SQLDelete(ByRef mSAFConnect As ISAFConnect, ByVal SQLString As String, Optional ByVal Options As SQLExecuteEnum = SQLExecuteEnum.seOnlyExecute) As Boolean
        On Error GoTo Err
        If Trim(SQLString) = "" Then Exit Function

        If Options = 0 Then
            mSAFConnect.ExecuteSQL(SQLString)
        Else
            mSAFConnect.ExecuteSQL(SQLString, Options)
        End If
        SQLDelete = True
Err:
    End Function

    ''' <summary>
    ''' Works the same way as SQLDelete: the statement runs once and the result reports only whether
    ''' it ran without error.
    ''' </summary>
    Public Function SQLUpdate(ByRef mSAFConnect As ISAFConnect, ByVal SQLString As String, Optional ByVal Options As SQLExecuteEnum = SQLExecuteEnum.seOnlyExecute, Optional ByVal IDField As String = "ID", Optional ByVal UpdateCount As Integer = 50000) As Boolean
        On Error GoTo Err
        If Trim(SQLString) = "" Then Exit Function


        If Options = 0 Then
            mSAFConnect.ExecuteSQL(SQLString)
        Else
            mSAFConnect.ExecuteSQL(SQLString, Options)
        End If
        SQLUpdate = True
Err:
    End Function

    'Vraci zustatek na bankovnim uctu k danemu datumu(vcetne) a bankovnimu uctu
    Public Function CountBankBalance(mSAFConnect As ISAFConnect, ByVal IDGRBankAccount As Integer, ByVal DocDate As Date) As Decimal
        ' Delegates to the VBalanceBank object's GetBalance, which reads Date and IDGRBankAccount
        ' from pParams and returns its result in the Balance entry. If GetBalance reports failure,
        ' the result stays 0.
        Dim pBalanceObj As ISAFObject, pParams As ISAFParams
        CountBankBalance = 0
        pBalanceObj = mSAFConnect.Parent.NewObject("VBalanceBank")
        pParams = mSAFConnect.Parent.newISAFParams()
        ParamsValue(pParams, "Date") = DocDate
        ParamsValue(pParams, "IDGRBankAccount") = IDGRBankAccount

        If pBalanceObj.Execute("GetBalance", pParams) Then
            CountBankBalance = ParamsValue(pParams, "Balance")
        End If
    End Function

    'Vraci zustatek v pokladne k danemu datumu(vcetne) a dane pokladne
    Public Function CountCashBalance(ByVal mSAFConnect As ISAFConnect, ByVal IDVRCashDesk As Integer, ByVal DocDate As Date) As Decimal
        ' Works like CountBankBalance, but uses VBalanceCash keyed by IDVRCashDesk; the result is
        ' 0 when GetBalance fails.
        Dim pBalanceObj As ISAFObject, pParams As ISAFParams
        CountCashBalance = 0
        pBalanceObj = mSAFConnect.Parent.NewObject("VBalanceCash")
        pParams = mSAFConnect.Parent.newISAFParams()
        ParamsValue(pParams, "Date") = DocDate
        ParamsValue(pParams, "IDVRCashDesk") = IDVRCashDesk

        If pBalanceObj.Execute("GetBalance", pParams) Then
            CountCashBalance = ParamsValue(pParams, "Balance")
        End If
    End Function

End Module
