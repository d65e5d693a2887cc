' Helpers for server-side report and period work: Execute runs a named routine and keeps the
' caller's callback only while it runs. SwitchCurFields and CalculateRefFields rewrite paired Ref
' columns of a table with UPDATEs built from its field list. FillCodes turns a report's ID-list
' fields into code lists saved on the report row. Messages come from strArray, which
' LoadSAFStrings fills and SStr reads in the language set in SAFLang. Option Compare Text makes
' every string = and <> here case-insensitive, and the tests on upper-cased field names depend on
' that.
Option Compare Text
Option Explicit

Partial Public Module SAFServFunctions

    ''' <summary>
    ''' Execute sets this from the CallBack parameter and resets it to Nothing when it returns.
    ''' </summary>
    Private CallBack As SAFTypeLib.ISAFCallback

    Public Const Date0 As Date = #12/30/1899# 'Date 0
    Public SAFLang As SAFTypeLib.SAFLanguageEnum

    ''' <summary>
    ''' Each value is a row of strArray; SStr accepts only 1 to 10, so a new member needs that bound
    ''' raised as well.
    ''' </summary>
    Public Enum safStrings As Integer
        'uses in the functions' procedures
        str_askCertifyDocs = 1
        str_askCertifyBookings
        str_askExistsReserved
        str_systemAccounting
        str_systemStore
        str_systemBank
        str_systemCA
        str_systemPurchase
        str_systemSales
        str_systemWages
    End Enum

    Private strArray(,) As String
    Private mStringsLoaded As Boolean

    Sub New()
        ' Chr and Asc of characters above 127 need the ANSI code pages.
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
    End Sub

    ''' <summary>
    ''' Empty Estonian or Russian text falls back to the English text, so none of a row's language
    ''' columns is left empty.
    ''' </summary>
    Private Sub Map_Str(ByVal sID As safStrings, ByVal s_Eng As String, ByVal s_Est As String, Optional ByVal s_Rus As String = "")
        'Map to Eng, Est and Rus versions
        strArray(sID, SAFTypeLib.SAFLanguageEnum.SL_ENG) = s_Eng
        strArray(sID, 4) = If(Len(s_Est) > 0, s_Est, s_Eng)
        strArray(sID, SAFTypeLib.SAFLanguageEnum.SL_RUS) = If(Len(s_Rus) > 0, s_Rus, s_Eng)
    End Sub

    Private Sub LoadSAFStrings()

        'loads all the strings into static array

        ReDim strArray(11, 5) 'leaves empty 0th column (for VISUAL BASIC - based ConfigItem Enumeration)

        'used in functions' procedures
        Map_Str(safStrings.str_askCertifyDocs, "Some %s documents before %s are not certified. Certify?", "Osa %s dokumente enne %s ei ole kinnitatud. Kas kinnitada?")
        Map_Str(safStrings.str_askCertifyBookings, "Some %s bookings before %s are not certified. Certify?", "Osa %s konteeringuid enne %s ei ole kinnitatud. Kas kinnitada?")
        Map_Str(safStrings.str_askExistsReserved, "There are reserved documents in this period!", "Perioodis on reserveeringu dokumente!")
        Map_Str(safStrings.str_systemAccounting, "accountancy", "raamatupidamise")
        Map_Str(safStrings.str_systemStore, "store", "lao")
        Map_Str(safStrings.str_systemBank, "bank", "panga")
        Map_Str(safStrings.str_systemCA, "capital assets", "põhivara")
        Map_Str(safStrings.str_systemPurchase, "purchase", "ostu")
        Map_Str(safStrings.str_systemSales, "sales", "müügi")
        Map_Str(safStrings.str_systemWages, "wages", "palga")


        mStringsLoaded = True
    End Sub

    ''' <summary>
    ''' Picks the text for SAFLang, or the English text when SAFLang is out of range or its cell is
    ''' empty, then splits it on %s and interleaves the pieces with Params. "Some %s bookings before
    ''' %s are not certified. Certify?" with "store" and "01.01" splits into "Some ", " bookings
    ''' before " and " are not certified. Certify?", giving "Some store bookings before 01.01 are
    ''' not certified. Certify?". An ID outside 1 to 10 returns an empty string.
    ''' </summary>
    Private Function SStr(ByVal sID As safStrings, ParamArray Params() As Object) As String
        Dim i As Integer
        Dim high As Integer
        Dim vPart() As String

        Dim s As String = ""

        If sID > 0 And sID < 11 Then
            If SAFLang >= SAFTypeLib.SAFLanguageEnum.SL_ENG And SAFLang <= SAFTypeLib.SAFLanguageEnum.SL_RUS Then _
                s = strArray(sID, SAFLang)
            If Len(s) = 0 Then s = strArray(sID, SAFTypeLib.SAFLanguageEnum.SL_ENG)

            ' Without parameters the %s markers are left in the text.
            If UBound(Params) >= 0 Then
                vPart = Split(s, "%s", , vbTextCompare)
                s = ""

                high = UBound(Params)
                ' Running to the larger bound keeps the text after the last marker and appends
                ' surplus parameters at the end; a marker without a parameter is simply removed.
                If UBound(vPart) > high Then high = UBound(vPart)

                For i = 0 To high
                    If i <= UBound(vPart) Then s = s + vPart(i)
                    If i <= UBound(Params) Then s = s & Params(i)
                Next i
            End If
        Else
            s = ""
        End If

        SStr = s
    End Function

    ''' <summary>
    ''' Prepends DecNum Mod 2 and halves DecNum by integer division until it reaches 0: 6 gives the
    ''' digits 0, 1, 1, read as "110". Zero or a negative number returns an empty string.
    ''' </summary>
    Public Function Dec2Bin(DecNum As Integer) As String
        On Error Resume Next

        Dec2Bin = ""

        While DecNum > 0
10:         Dec2Bin = CStr(DecNum Mod 2) & Dec2Bin
20:         DecNum = DecNum \ 2
        End While
    End Function

    ''' <summary>
    ''' Only the name ClosePeriod, in any letter case, is dispatched; any other name returns
    ''' Nothing. Under On Error Resume Next an error in the routine does not reach the caller, and
    ''' CallBack is still cleared.
    ''' </summary>
    Public Function Execute(ByVal Name As String,
                            ByRef Params As SAFTypeLib.ISAFParams) As Object
        On Error Resume Next

        If Params.Exists("CallBack") Then CallBack = ParamsValue(Params, "CallBack")

        Select Case Name
            Case "ClosePeriod"
                Execute = ClosePeriod(Params)
        End Select

        CallBack = Nothing
    End Function


    ''' <summary>
    ''' When the RptCurMode parameter is "REF", pairs each column ending in Ref (except
    ''' ExchangeRateRef) with the same name ending in Base or, failing that, without Ref, and
    ''' assigns the two to each other: AmountRef with AmountBase present adds ",
    ''' AMOUNTBase=AMOUNTREF, AMOUNTREF=AMOUNTBase". Tables starting with L_ are opened through
    ''' InitObject with the condition 0=1, which matches no rows. TableFilter becomes the WHERE
    ''' clause. Returns True also when the mode is not REF, and False when SAFConn is Nothing or a
    ''' step raises.
    ''' </summary>
    Public Function SwitchCurFields(ByRef SAFConn As SAFTypeLib.ISAFConnect,
                                          ByVal TableName As String,
                                          ByRef pParams As SAFTypeLib.ISAFParams,
                                          Optional ByVal TableFilter As String = "") As Boolean
        Dim i As Integer

        Dim sTmp As String = ""
        Dim sTmp1 As String = ""

        Dim Obj As SAFTypeLib.ISAFObject
        Dim F As SAFTypeLib.ISAFField
        Dim Fs As SAFTypeLib.ISAFFields

        ' On Access, pairs after the 62nd go to s_Update1 and a second UPDATE; on other databases
        ' one statement carries them all. Mid(..., 3) drops the leading ", " of each list.
        Dim s_Update As String = ""
        Dim s_Update1 As String = ""

        If SAFConn Is Nothing Then Exit Function

10:     On Error GoTo L_Exit


20:     If CStr(ParamsValue(pParams, "RptCurMode")) = "REF" Then

30:         If Left(TableName, 2) = "L_" Then
40:             Obj = SAFConn.Parent.InitObject(TableName, "", "0=1", "",
                                                                              SAFTypeLib.SAFRecordSetType.SAFOBJECT_NORMAL)
50:         Else
60:             Obj = SAFConn.Parent.NewObject(TableName)
70:         End If

80:         With Obj
90:             Fs = .Fields
100:            If Left(TableName, 2) <> "L_" Then
110:                .Execute("FillIndexInfo", Nothing, 0)
120:            End If

130:            For Each F In Fs

140:                sTmp = UCase(F.Name)
150:                sTmp1 = ""

160:                If Right(sTmp, 3) = "Ref" And sTmp <> "ExchangeRateRef" Then

170:                    If .Fields.Exists(Left(sTmp, Len(sTmp) - 3) + "Base") Then _
                            sTmp1 = Left(sTmp, Len(sTmp) - 3) + "Base" _
                        Else If .Fields.Exists(Left(sTmp, Len(sTmp) - 3)) Then _
                            sTmp1 = Left(sTmp, Len(sTmp) - 3)

180:                    If sTmp1 <> "" Then

190:                        i += 1
200:                        If SAFConn.DBType = SAFTypeLib.DBTypeEnum.SDB_Access And i > 62 Then
210:                            s_Update1 = s_Update1 & ", " & sTmp1 & "=" & sTmp & ", " & sTmp & "=" & sTmp1
220:                        Else
230:                            s_Update = s_Update & ", " & sTmp1 & "=" & sTmp & ", " & sTmp & "=" & sTmp1
240:                        End If

250:                    End If

260:                End If

270:            Next
280:        End With

300:        If s_Update <> "" Then _
                SAFConn.ExecuteSQL("UPDATE " & TableName & " SET " & Mid(s_Update, 3) & If(TableFilter = "", "", " WHERE " & TableFilter),
                                   SAFTypeLib.SQLExecuteEnum.SQLEXEC_NOTRANS)

310:        If s_Update1 <> "" Then _
                SAFConn.ExecuteSQL("UPDATE " & TableName & " SET " & Mid(s_Update1, 3) & If(TableFilter = "", "", " WHERE " & TableFilter),
                                   SAFTypeLib.SQLExecuteEnum.SQLEXEC_NOTRANS)
320:    End If

330:    SwitchCurFields = True

L_Exit:
        On Error Resume Next

340:    Fs = Nothing
    End Function


    ''' <summary>
    ''' Sets each &lt;name&gt;Ref column (except ExchangeRateRef) to its &lt;name&gt; column divided
    ''' by today's rate of the reference currency, rounded to whole units: a rate of 4 and an Amount
    ''' of 1000 give an AmountRef of 250. The currency comes from the GRCurrency RefCurrency option.
    ''' When that option or the rate is 0, nothing is updated, yet the result is True. False means
    ''' SAFConn was Nothing or a step raised.
    ''' </summary>
    Public Function CalculateRefFields(ByRef SAFConn As SAFTypeLib.ISAFConnect,
                                       ByVal TableName As String,
                                       Optional ByVal TableFilter As String = "") As Boolean
        Dim Obj As SAFTypeLib.ISAFObject
        Dim F As SAFTypeLib.ISAFField
        Dim Fs As SAFTypeLib.ISAFFields
        Dim sTmp As String = ""
        Dim sTmp1 As String = ""
        Dim RefCur As Integer
        Dim RateValue As Double
        Dim s_Update1 As String = ""

        If SAFConn Is Nothing Then Exit Function

10:     On Error GoTo L_Exit

20:     Obj = SAFConn.Parent.NewObject(TableName)

30:     RefCur = SAFConn.GetOption(0, "GRCurrency", "RefCurrency", 0, False)
40:     If RefCur <> 0 Then
50:         RateValue = CurRate(SAFConn, RefCur, Today)
60:         If RateValue <> 0 Then

70:             With Obj
80:                 Fs = .Fields
90:                 For Each F In Fs

100:                    sTmp = UCase(F.Name)
110:                    sTmp1 = ""

120:                    If Right(sTmp, 3) = "Ref" And sTmp <> "ExchangeRateRef" Then

130:                        If .Fields.Exists(Left(sTmp, Len(sTmp) - 3)) Then

140:                            sTmp1 = Left(sTmp, Len(sTmp) - 3)
150:                            s_Update1 = s_Update1 & ", " & sTmp & "=round(" & sTmp1 & "/" & SQLDouble(RateValue) & ",0)"

160:                        End If

170:                    End If

180:                Next
190:            End With

210:            If s_Update1 <> "" Then _
                    SAFConn.ExecuteSQL("UPDATE " & TableName & " SET " & Mid(s_Update1, 3) & If(TableFilter = "", "", " WHERE " & TableFilter),
                                       SAFTypeLib.SQLExecuteEnum.SQLEXEC_NOTRANS)
            End If
        End If

220:    CalculateRefFields = True

L_Exit:
        On Error Resume Next

230:    Fs = Nothing
    End Function

    ''' <summary>
    ''' Keeps only the comma-separated items that parse as whole numbers with an optional leading
    ''' sign, rewritten in invariant form, so the result can go straight into IN(...): " 12, x,-3
    ''' ,4.5" gives "12,-3". Input with no valid item gives an empty string.
    ''' </summary>
    Private Function IDList(ByVal sIDs As String) As String
        Dim parts As New System.Collections.Generic.List(Of String)
        Dim n As Long
        For Each sPart As String In Split(sIDs, ",")
            If Long.TryParse(Trim(sPart), Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture, n) Then _
                parts.Add(n.ToString(Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", parts)
    End Function

    ''' <summary>
    ''' Handles each field ending in IDs, except DocIDs, GRDocTypeIDs, SeriesIDs and CatIDs (CatIDs
    ''' is kept only for SAFType DPInventoryB). For each one it picks a source table and register
    ''' name, and skips the field unless a matching &lt;RegName&gt;Codes field exists. An empty list
    ''' blanks those codes and, for types starting with BP, sets &lt;RegName&gt;CUse to 0. Otherwise
    ''' CUse becomes 1 when rows are found, and their values fill the codes. All assignments go out
    ''' in one UPDATE of the report's own row.
    ''' </summary>
    Public Function FillCodes(ByRef ReportObj As SAFTypeLib.ISAFObject) As Boolean
        Dim s As String = ""
        Dim sTmp As String = ""
        Dim ObjTmp As SAFTypeLib.ISAFObject
        Dim F As SAFTypeLib.ISAFField
        Dim Fs As SAFTypeLib.ISAFFields
        Dim SAFConn As SAFTypeLib.ISAFConnect
        ' Outside the fixed cases, the table is the field name without IDs, and RegName also drops
        ' its first two characters: GRArticleIDs gives the table GRARTICLE and the register
        ' ARTICLE.
        Dim RegName As String = ""
        Dim SAFType As String = ""
        ' Holds the SET list, each entry led by ", ". Codes are added by reopening the last quote.
        ' From ACCOUNTCodes='' the code 1000 gives ACCOUNTCodes='1000', because text ending in ''
        ' gets no separator, and a further code 2000 gives ACCOUNTCodes='1000, 2000'. Quotes
        ' inside a code are doubled first.
        Dim s_Insert As String = ""
        Dim sTable As String = ""
        ' Names the column of the lookup query that supplies the written values: Code, Name or
        ' DXCode, with SurName serving as Name for EREmployee. It is read from the user's Reports
        ' FillParameters option.
        Dim sDefaultParam As String = ""


10:     On Error GoTo L_Exit

20:     SAFType = ReportObj.SAFType
30:     SAFConn = ReportObj.SAFConnect
40:     With ReportObj
50:         Fs = .Fields
60:         For Each F In Fs
70:             sTmp = UCase(F.Name)
80:             If _
            Right(sTmp, 3) = "IDs" And _
            (Right(sTmp, 6) <> "CatIDs" Or SAFType = "DPInventoryB" And Right(sTmp, 6) = "CatIDs") And _
            sTmp <> "DocIDs" And _
            sTmp <> "GRDocTypeIDs" And _
            sTmp <> "SeriesIDs" _
            Then
90:                 RegName = Left(sTmp, Len(sTmp) - 3)
100:                s = IDList(Trim(.Field(sTmp)))

110:                If sTmp = "AccountIDS" Then
120:                    sTable = "BRAccount"
130:                    RegName = Left(sTmp, Len(sTmp) - 3)
140:                ElseIf sTmp = "WorkerIDs" Then
150:                    sTable = "EREmployee"
160:                    RegName = Left(sTmp, Len(sTmp) - 3)
170:                ElseIf sTmp = "PartnerIDs" Or sTmp = "SellerIDs" Then
180:                    sTable = "GRCompany"
190:                    RegName = Left(sTmp, Len(sTmp) - 3)
200:                ElseIf sTmp = "CRCAssetsIDs" Then
210:                    sTable = "CRCapitalAssets"
220:                    RegName = Left(sTmp, Len(sTmp) - 3)
230:                ElseIf sTmp = "ArtCompanyIDs" Then
240:                    sTable = "GRArticle"
250:                    RegName = Left(sTmp, Len(sTmp) - 3)
260:                ElseIf sTmp = "SenderStoreIDs" Then
270:                    sTable = "DRStore"
280:                    RegName = Left(sTmp, Len(sTmp) - 3)
290:                ElseIf Mid(sTmp, 3, 8) = "Register" Then
300:                    sTable = Left(sTmp, Len(sTmp) - 3)
310:                    RegName = Mid(sTmp, 2, Len(sTmp) - 4)
320:                ElseIf sTmp = "WRPDependentIDs" Then
330:                    sTable = "WRPersonDependent"
340:                    RegName = "PDependent"
350:                ElseIf sTmp = "ExtraPAccountIDs" Or sTmp = "SocialPAccountIDs" Then
360:                    sTable = "WRPayAccount"
370:                    RegName = Left(sTmp, Len(sTmp) - 3)
380:                Else
390:                    sTable = Left(sTmp, Len(sTmp) - 3)
400:                    RegName = Mid(sTmp, 3, Len(sTmp) - 5)
410:                End If
420:                If Not ReportObj.Fields.Exists(RegName & "Codes") Then Continue For

430:                If s = "" Then
440:                    If Left(SAFType, 2) = "BP" Then
450:                        s_Insert = s_Insert & ", " & RegName & "CUse=0, " & RegName & "Codes=''"
460:                    Else
470:                        s_Insert = s_Insert & ", " & RegName & "Codes=''"
480:                    End If
490:                    Continue For
500:                End If

530:                ObjTmp = SAFConn.Parent.InitObject( _
                        "SELECT A.Code, " & If(sTable = "EREmployee", "A.SurName AS Name", "A.Name") & ", A.DXCode, '" & RegName & _
                        "' AS RegName FROM " & sTable & " A WHERE A.ID IN(" & s & ")", "", "", "", _
                        SAFTypeLib.SAFRecordSetType.SAFOBJECT_LIST)

540:            Else
550:                Continue For

560:            End If
570:            If Not ObjTmp.EOF Then _
                    If Left(SAFType, 2) = "BP" Then _
                        s_Insert = s_Insert & ", " & RegName & "CUse=1, " & RegName & "Codes=''" _
                    Else _
                        s_Insert = s_Insert & ", " & RegName & "Codes=''"

580:            sDefaultParam = CType(SAFConn.GetUserOption(SAFConn.UserID, "Reports", "FillParameters", "Code", False), String)
590:            While Not ObjTmp.EOF
600:                s_Insert = Left(s_Insert, Len(s_Insert) - 1) & If(Right(s_Insert, 2) = "''", "", ", ") & Replace(ObjTmp.Field(sDefaultParam), "'", "''") & "'"
610:                ObjTmp.NextRec()
620:            End While
630:            ObjTmp = Nothing
640:        Next
650:    End With

660:    If s_Insert <> "" Then SAFConn.ExecuteSQL("UPDATE " & SAFType & " SET " & Mid(s_Insert, 3) & " WHERE ID=" & ReportObj.Field("ID"),
                                                  SAFTypeLib.SQLExecuteEnum.SQLEXEC_DEFAULT)

670:    FillCodes = True

' Error jumps land here too, so the result stays False unless every step, including the UPDATE,
' ran without raising.
L_Exit:
        On Error Resume Next
    End Function

End Module
