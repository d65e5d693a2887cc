' Helpers for query building, record ordering, currency selection, bank codes, UTF-8 conversion,
' stored-procedure parameters and IBAN check digits. QueryCodeToID and QueryIDToCode are inverses:
' each turns a comma-separated argument into SQL against the table linked to a field, and they
' share the same double-comma convention for codes that contain commas. MoveRecord and AddSPParams
' work on caller-supplied ISAFParams bags, and BaseCurrencyCode reads branch options through the
' connection. Option Compare Text makes every Like, Select Case and = string test here
' case-insensitive.
Option Compare Text

Imports SAFTypeLib
Imports System.Text.RegularExpressions
Imports Mellaria.SAF.VB6Helper.VB6Helper

Partial Public Module SAFServFunctions

#Region "Query Functions"

    ''' <summary>
    ''' Converts a list of codes into a comma-separated list of record IDs when the condition
    ''' compares a Code, DXCode or SAFIndex field, or is IN QUERY. Any other condition or field
    ''' returns pArgument unchanged. A runtime error jumps to NoSuccess, and the function then
    ''' returns Nothing, as it also does when no linked table is found or no rows match.
    ''' </summary>
    Public Function QueryCodeToID(pField As String, _
                       pCondition As String, pArgument As String, _
                       pSourceTableOB As ISAFObject, _
                       pQueryLinkTable As String) As String


        Dim ResultValue As String
        Dim I As Integer
        Dim TableOB As ISAFObject
        Dim R As ISAFParams

        Dim CodeList() As String
        Dim LinkTable As String
        Dim CodeField As String

        Dim strIDs As String


        On Error GoTo NoSuccess
        strIDs = ""
        CodeField = ""

        Select Case pCondition

            Case "=", "<>", "IN", "NOT IN", "IN QUERY"
                If pField Like "*.Code" _
                        Or pField Like "*.DXCode" _
                        Or pField Like "*.SAFIndex" _
                        Or pCondition = "IN QUERY" Then

                    ' A doubled comma escapes a comma inside a code. For example, "A,,B,C" becomes
                    ' "A@$B,C", splits into "A@$B" and "C", and is restored to 'A,B','C'. Single
                    ' quotes are doubled so each code is a valid SQL literal.
                    CodeList = Split(Replace(pArgument, ",,", "@$"), ",")
                    strIDs = ""
                    For I = 0 To UBound(CodeList)
                        strIDs = strIDs & "'" & Replace(Replace(CodeList(I), "@$", ","), "'", "''") & "',"
                    Next I
                    If Len(strIDs) > 0 Then
                        strIDs = Left$(strIDs, Len(strIDs) - 1)

                        If pCondition = "IN QUERY" Then
                            LinkTable = pQueryLinkTable
                            CodeField = "Code"
                        Else
                            ' Errors are ignored only around the LinkedTableName lookup, so a
                            ' failure leaves LinkTable empty and skips the query rather than
                            ' aborting.
                            On Error Resume Next
                            LinkTable = ""
                            R = pSourceTableOB.SAFConnect.Parent.newISAFParams()
                            R.ParamsValue("Field") = pField
                            LinkTable = pSourceTableOB.Execute("LinkedTableName", R)
                            On Error GoTo NoSuccess
                            ' The code column is the part after the last dot, so "Item.Code" gives
                            ' "Code". A name with no dot is used whole, because InStrRev returns
                            ' 0.
                            CodeField = Mid$(pField, InStrRev(pField, ".") + 1)
                        End If

                        If Len(LinkTable) > 0 Then
                            ' The quoted codes form the IN list, and the ID of each matching row
                            ' is appended with a trailing comma that is trimmed afterwards.
                            TableOB = pSourceTableOB.SAFConnect.Parent.InitObject("SELECT ID FROM " & LinkTable & " WHERE " & CodeField & " In (" & strIDs & ")", , , , SAFRecordSetType.saftypeADOStatic)
                            strIDs = ""
                            Do Until TableOB.EOF
                                strIDs = strIDs & TableOB.Field("ID") & ","
                                TableOB.NextRec()
                            Loop

                            If Len(strIDs) > 0 Then
                                ResultValue = Left$(strIDs, Len(strIDs) - 1)
                            End If

                            TableOB = Nothing
                        End If

                    End If
                Else
                    ResultValue = pArgument
                End If
            Case Else
                ResultValue = pArgument
        End Select

        Return ResultValue

NoSuccess:

    End Function

    ''' <summary>
    ''' Reverse of QueryCodeToID, turning a list of IDs into the matching codes under the same
    ''' conditions. Each returned code has its commas doubled so that QueryCodeToID can split the
    ''' list back correctly.
    ''' </summary>
    Public Function QueryIDToCode(pField As String, _
                        pCondition As String, pArgument As String, _
                        pSourceTableOB As ISAFObject, _
                        pQueryLinkTable As String) As String

        Dim ResultValue As String
        Dim I As Integer
        Dim TableOB As ISAFObject
        Dim R As ISAFParams

        Dim CodeList() As String
        Dim LinkTable As String
        Dim CodeField As String

        Dim strIDs As String
        Dim strCodes As String


        On Error GoTo NoSuccess
        strIDs = ""
        strCodes = ""
        CodeField = ""

        Select Case pCondition

            Case "=", "<>", "IN", "NOT IN", "IN QUERY"
                If pField Like "*.Code" _
                        Or pField Like "*.DXCode" _
                        Or pField Like "*.SAFIndex" Or _
                        pCondition = "IN QUERY" Then

                    ' IDs are split on plain commas with no escape handling, because IDs are not
                    ' expected to contain commas.
                    CodeList = Split(pArgument, ",")
                    strIDs = ""
                    For I = 0 To UBound(CodeList)
                        strIDs = strIDs & "'" & Replace(CodeList(I), "'", "''") & "',"
                    Next I
                    If Len(strIDs) > 0 Then
                        strIDs = Left$(strIDs, Len(strIDs) - 1)
                    End If

                    If Len(strIDs) > 0 Then
                        If pCondition = "IN QUERY" Then
                            LinkTable = pQueryLinkTable
                            CodeField = "Code"
                        Else
                            On Error Resume Next
                            LinkTable = ""
                            R = pSourceTableOB.SAFConnect.Parent.newISAFParams()
                            R.ParamsValue("Field") = pField
                            LinkTable = pSourceTableOB.Execute("LinkedTableName", R)
                            On Error GoTo NoSuccess
                            CodeField = Mid$(pField, InStrRev(pField, ".") + 1)
                        End If

                        If Len(LinkTable) > 0 Then
                            TableOB = pSourceTableOB.SAFConnect.Parent.InitObject("SELECT " & CodeField & " FROM " & LinkTable & " WHERE ID In (" & strIDs & ")", , , , SAFRecordSetType.saftypeADOStatic)

                            ' Exit Function here leaves ResultValue unset, so the caller gets
                            ' Nothing.
                            If TableOB Is Nothing Then
                                Exit Function
                            End If

                            strCodes = ""
                            Do Until TableOB.EOF
                                ' A code "A,B" is emitted as "A,,B", which is the form
                                ' QueryCodeToID decodes.
                                strCodes = strCodes & Replace(CStr(TableOB.Field(CodeField)), ",", ",,") & ","
                                TableOB.NextRec()
                            Loop
                            If Len(strCodes) > 0 Then
                                ResultValue = Left$(strCodes, Len(strCodes) - 1)
                            End If
                            TableOB = Nothing
                        End If

                    End If


                Else
                    ResultValue = pArgument
                End If
            Case Else
                ResultValue = pArgument
        End Select

        Return ResultValue

NoSuccess:

    End Function

#End Region


    ''' <summary>
    ''' Swaps the SortNo of the current record in Params("OB") with its next or previous neighbour,
    ''' according to Params("Direction"). It returns True only when a swap happened. At either end
    ''' of the set, the cursor goes back to the starting bookmark and the result is False.
    ''' </summary>
    Public Function MoveRecord(ByRef Params As ISAFParams) As Boolean

        Dim OB As ISAFObject
        Dim TBookmark As Object
        Dim TSortNo As Integer
        Dim TBookmark2 As Object
        Dim TSortNo2 As Integer

        OB = Params.ParamsValue("OB")
        MoveRecord = False

        If Params.ParamsValue("Direction") = ISAFSearchEnum.saftypeNext Then
            If Not OB.EOF Then
                ' The bookmark and SortNo of the starting record are kept so the cursor can return
                ' to it. For example, if the current record has SortNo 3 and the next has 4, the
                ' next record gets 3 and the original gets 4.
                TBookmark = OB.Bookmark
                TSortNo = OB.Field("SortNo")
                OB.NextRec()
                If Not OB.EOF Then
                    TBookmark2 = OB.Bookmark
                    TSortNo2 = OB.Field("SortNo")
                    OB.Field("SortNo") = TSortNo
                    ' Each record is updated before the bookmark moves, so both writes are saved
                    ' separately.
                    OB.Update()
                    OB.Bookmark = TBookmark
                    OB.Field("SortNo") = TSortNo2
                    OB.Update()
                    ' If the object supports this attribute, the neighbour's bookmark is passed
                    ' through the negated attribute index. Order is then reassigned to itself to
                    ' re-sort, and the cursor is placed on that bookmark. Otherwise the whole
                    ' object is requeried.
                    If OB.Attributes(ISAFObjectAttributeEnum.saftypeAttRemoveSortOldBookmark) Then
                        OB.Attributes(-ISAFObjectAttributeEnum.saftypeAttRemoveSortOldBookmark) = TBookmark2
                        OB.Order = OB.Order
                        OB.Bookmark = TBookmark2
                    Else : OB.Requery()
                    End If
                    MoveRecord = True
                Else : OB.Bookmark = TBookmark
                End If
            End If

        ElseIf Params.ParamsValue("Direction") = ISAFSearchEnum.saftypePrev Then
            ' Mirror of the Next branch, using PrevRec and BOF.
            If Not OB.BOF Then
                TBookmark = OB.Bookmark
                TSortNo = OB.Field("SortNo")
                OB.PrevRec()
                If Not OB.BOF Then
                    TBookmark2 = OB.Bookmark
                    TSortNo2 = OB.Field("SortNo")
                    OB.Field("SortNo") = TSortNo
                    OB.Update()
                    OB.Bookmark = TBookmark
                    OB.Field("SortNo") = TSortNo2
                    OB.Update()
                    If OB.Attributes(ISAFObjectAttributeEnum.saftypeAttRemoveSortOldBookmark) Then
                        OB.Attributes(-ISAFObjectAttributeEnum.saftypeAttRemoveSortOldBookmark) = TBookmark2
                        OB.Order = OB.Order
                        OB.Bookmark = TBookmark2
                    Else : OB.Requery()
                    End If
                    MoveRecord = True
                Else : OB.Bookmark = TBookmark
                End If
            End If
        End If
        OB = Nothing

    End Function


    ''' <summary>
    ''' Returns the first three characters of the currency code stored under either the BaseCurrency
    ''' or the RefCurrency option, or "" when no matching currency row exists.
    ''' </summary>
    Public Function BaseCurrencyCode(ByRef SAFConnect As ISAFConnect, DocDate As DateTime) As String

        Dim WhichCurrency As String = ""
        Dim rs As ISAFObject
        Dim SwitchDate As DateTime
        Dim CurrencyChanged As Boolean
        Dim RefCurrency As Integer

        BaseCurrencyCode = ""
        SwitchDate = #1/1/1900#
        RefCurrency = 0

        CurrencyChanged = SAFConnect.GetOption(ISAFScopeEnum.saftypeScope_System, _
                   "GRCurrency", "CurrencyChanged", ISAFScopeEnum.saftypeScope_System_Branch)

        ' The switch date is stored as an OLE Automation date number, hence CDbl followed by
        ' FromOADate.
        SwitchDate = Date.FromOADate(CDbl(SAFConnect.GetUserOption(ISAFScopeEnum.saftypeScope_System, _
                       "EURReady", "ShowEEKFrom", ISAFScopeEnum.saftypeScope_System_Branch)))


        RefCurrency = SAFConnect.GetOption(ISAFScopeEnum.saftypeScope_System,
                        "GRCurrency", "RefCurrency", ISAFScopeEnum.saftypeScope_System_Branch)

        ' Example: a document dated before SwitchDate with CurrencyChanged False gets
        ' BaseCurrency. The same document with CurrencyChanged True gets RefCurrency, unless
        ' RefCurrency is 0.
        If SwitchDate > #1/1/2000# And _
            DocDate > #1/1/2000# Then
            ' And binds tighter than Or, so there are three separate cases. CurrencyChanged flips
            ' which side of SwitchDate uses the base currency, and a RefCurrency of 0 always selects
            ' it.
            If DocDate < SwitchDate And Not CurrencyChanged _
                    Or DocDate >= SwitchDate And CurrencyChanged _
                    Or RefCurrency = 0 Then
                WhichCurrency = "BaseCurrency"
            Else : WhichCurrency = "RefCurrency"
            End If
        Else
            ' If either date is not after the fixed cutoff, the switch options are ignored and the
            ' base currency is used.
            WhichCurrency = "BaseCurrency"
        End If

        rs = Nothing
        ' The currency ID is cast to nvarchar because the option value is stored as text. The join
        ' picks the currency whose ID equals the value of the GRCurrency option named
        ' WhichCurrency.
        rs = SAFConnect.Parent.InitObject( _
                    "SELECT C.Code FROM GRCurrency C INNER JOIN SAFOption O ON cast(C.ID as nvarchar)=O.OptValue " & _
                    "WHERE O.Category='GRCurrency' AND O.Name=N'" & WhichCurrency & "'")

        If Not rs.EOF Then
            BaseCurrencyCode = Left$(rs.Field("code"), 3)
        End If
        rs = Nothing

    End Function

    ''' <summary>
    ''' Reads characters 5 and 6 of the account number and maps those two digits to a three-digit
    ''' code through a fixed table. For example, "ABCD42..." gives "742". The result is "" for a
    ''' short account number, non-numeric digits or any pair not in the table.
    ''' </summary>
    Public Function GetBankCode(ByVal AccountNo As String) As String

        Dim strFil As String
        strFil = Mid$(AccountNo, 5, 2)
        GetBankCode = ""

        If (strFil <> "") And IsNumeric(strFil) Then
            If Left$(strFil, 2) = "88" Then
                GetBankCode = "699"
            ElseIf Left$(strFil, 2) = "42" Then
                GetBankCode = "742"
            ElseIf Left$(strFil, 2) = "16" Then
                GetBankCode = "160"
            ElseIf Left$(strFil, 2) = "10" Then
                GetBankCode = "401"
            ElseIf Left$(strFil, 2) = "22" Then
                GetBankCode = "767"
            ElseIf Left$(strFil, 2) = "96" Then
                GetBankCode = "696"
            ElseIf Left$(strFil, 2) = "17" Then
                GetBankCode = "801" 'Citadele
            ElseIf Left$(strFil, 2) = "12" Then
                GetBankCode = "700" 'HABA
            ElseIf Left$(strFil, 2) = "55" Then
                GetBankCode = "798" 'Unicredit
            ElseIf Left$(strFil, 2) = "33" Then
                GetBankCode = "720" 'SEB
            ElseIf Left$(strFil, 2) = "83" Then
                GetBankCode = "695" 'Nordea
            ElseIf Left$(strFil, 2) = "00" Then
                GetBankCode = "793" 'Rietumu
            ElseIf Left$(strFil, 2) = "51" Then
                GetBankCode = "690" 'Trasta
            ElseIf Left$(strFil, 2) = "77" Then
                GetBankCode = "689" 'Republikas
            ElseIf Left$(strFil, 2) = "75" Then
                GetBankCode = "697" 'Eker
            End If
        End If
    End Function

    ''' <summary>
    ''' Encodes each UTF-16 character as one to three characters whose codes are the UTF-8 byte
    ''' values. And binds tighter than Or, so "ac And &amp;H3F Or &amp;H80" keeps the low six bits
    ''' and sets the continuation marker. For example, 233 (é) gives 233\64 = 3 Or &amp;HC0 =
    ''' &amp;HC3, then (233 And &amp;H3F) Or &amp;H80 = &amp;HA9.
    ''' </summary>
    Public Function UTF8_Encode(ByVal inp As String) As String
        Dim ol, c1, c2, c3 As String
        Dim ac, ic As Integer
        Dim outp As String = ""
        ol = ""
        c1 = ""
        c2 = ""
        c3 = ""
        For ic = 1 To Len(inp)
            ol = Mid$(inp, ic, 1)
            ac = AscW(ol)
            If ac < &H80 Then
                outp = outp & (ol)
            ElseIf ac < &H800 Then
                c1 = Chr(ac \ 64 Or &HC0)
                c2 = Chr(ac And &H3F Or &H80)
                outp = outp & (c1 & c2)
            Else
                c1 = Chr(ac \ 4096 Or &HE0)
                c2 = Chr(ac \ 64 And &H3F Or &H80)
                c3 = Chr(ac And &H3F Or &H80)
                outp = outp & (c1 & c2 & c3)
            End If
        Next ic
        UTF8_Encode = outp
    End Function

    ''' <summary>
    ''' Rebuilds characters from UTF-8 byte values. A lead byte sets ibs to the sequence length and
    ''' starts outc with its payload bits. Each continuation byte decrements ibs and shifts in six
    ''' more bits, and the character is emitted when ibs reaches 1. Example: &amp;HC3 gives ibs 2
    ''' and outc 3, then &amp;HA9 gives outc 3*64+41 = 233.
    ''' </summary>
    Public Function UTF8_Decode(ByVal inp As String) As String
        Dim c As String
        Dim ac As Integer
        Dim ibs, outc, inc As Integer
        Dim outp As String = ""
        c = ""
        For inc = 1 To Len(inp)
            c = Mid$(inp, inc, 1)
            ac = Asc(c)

            ' The masks are tested from the longest sequence down, because any byte matching &HF0
            ' would also match the &HE0 and &HC0 tests.
            If (ac And &HF0) = &HF0 Then
                ibs = 4
                outc = ac And 7
            ElseIf (ac And &HE0) = &HE0 Then
                ibs = 3
                outc = ac And &HF
            ElseIf (ac And &HC0) = &HC0 Then
                ibs = 2
                outc = ac And &H1F
            ElseIf (ac And &H80) = &H80 Then
                ibs = ibs - 1
                outc = outc * &H40 + (ac And &H3F)
                If ibs = 1 Then
                    outp = outp & (ChrW(outc))
                End If
            ElseIf ac < &H80 Then
                outp = outp & (c)
            End If
        Next inc
        UTF8_Decode = outp
    End Function

    ''' <summary>
    ''' Stores one stored-procedure parameter in the nested "SPParams" bag under keys prefixed with
    ''' the index. For example, index 2 writes "2|Type", "2|Direction" and "2|Value". Params must
    ''' already contain an SPParams object.
    ''' </summary>
    Public Sub AddSPParams(ByRef Params As ISAFParams, _
                           ByVal index As Integer, _
                           ByVal ParamType As Integer, _
                           ByVal Direction As Integer, _
                           Optional ByVal Value As Object = Nothing, _
                           Optional ByVal Size As Integer = 0)

        Dim SPParams As ISAFParams

        SPParams = Params.ParamsObject("SPParams")
        SPParams.ParamsValue(index & "|Type") = ParamType
        ' A Size of 0 means no "|Size" key is written at all.
        If Size <> 0 Then
            SPParams.ParamsValue(index & "|Size") = Size
        End If
        SPParams.ParamsValue(index & "|Direction") = Direction
        SPParams.ParamsValue(index & "|Value") = Value

    End Sub

    ''' <summary>
    ''' Recomputes the two IBAN check digits and returns the IBAN with them in positions 3–4, or ""
    ''' when the length without spaces is outside 15–34 or the letter/digit test fails. The country
    ''' code is upper-cased, and everything after position 4 is copied from the original input,
    ''' spaces included.
    ''' </summary>
    Public Function CheckIBAN(IBAN As String) As String
        '18.01.2018
        'Versions of .Net Framework Prior to .Net 4.5 do not recognize the words [A-Z] as [{ÀÁÂ..ÜŸ}] therefore we must use the RegexOptions.CultureInvariant Option
        'Use [a-zA-Z]{2}[0-9]{2} to search für any two letters and any two numbers
        Dim IsAlnum As Boolean
        Dim MatchedString As String
        Dim I As Integer
        Dim TmpString As String = ""
        Dim CheckDigit As Integer
        Dim TmpString2 As String = ""
        Dim RemainderStr As String = ""
        Dim sReturn As String = ""

        TmpString = Replace(IBAN, " ", "")

        If Len(TmpString) < 15 _
                Or Len(TmpString) > 34 Then
            Return sReturn
        End If

        IsAlnum = TmpString Like "[A-Z][A-Z][0-9][0-9]*"
        ' The pattern is unanchored, so two letters followed by two digits anywhere in the string
        ' satisfy it.
        IsAlnum = Regex.IsMatch(TmpString, "[a-zA-Z]{2}[0-9]{2}", RegexOptions.CultureInvariant)

        If Not IsAlnum Then
            Return sReturn
        End If

        ' The first four characters are moved to the end with the check digits replaced by "00".
        ' For example, "XX99ABC1" becomes "ABC1XX00".
        TmpString = Mid(TmpString, 5) & Left(TmpString, 2) & "00"
        I = 1
        Do Until I > Len(TmpString)
            MatchedString = Mid(TmpString, I, 1)
            Dim test As Double = 0
            If Not (Double.TryParse(MatchedString, test)) Then
                ' Each letter becomes its code minus 55, so A gives 10 and Z gives 35. Characters
                ' outside that range make the function return "".
                If AscW(UCase(Mid(TmpString, I))) - 55 < 10 Or AscW(UCase(Mid(TmpString, I))) - 55 > 35 Then
                    Return sReturn
                End If
                TmpString = Left(TmpString, I - 1) & Vb6Format(AscW(UCase(Mid(TmpString, I))) - 55, "00") & Mid(TmpString, I + 1)
                'Valodas burtu kodi A..Z: 65..90, parrechinot uz skaitli 10..35
                I = I + 1
            End If
            I = I + 1
        Loop

        I = 0

        TmpString2 = TmpString
        ' Computes the remainder mod 97 piecewise: the first five digits are reduced mod 97 and
        ' the result is prepended to the rest, which keeps each value within Integer range. For
        ' example, "1234567" becomes 12345 Mod 97 = 26 followed by "67", giving "2667", which
        ' stops the loop because it is five characters or fewer.
        Do While Len(TmpString2) > 5
            RemainderStr = Left(TmpString2, 5)
            If Len(TmpString2) > 5 Then
                TmpString2 = Right(TmpString2, Len(TmpString2) - 5)
            End If
            I = CInt(RemainderStr)
            TmpString2 = (I Mod 97) & TmpString2
        Loop

        If IsNumeric(TmpString2) Then
            ' Mod binds tighter than subtraction. Continuing the example, 2667 Mod 97 = 48, so the
            ' check digit is 50.
            CheckDigit = 98 - CInt(TmpString2) Mod 97
        Else : Return sReturn
        End If
        ' The "00" format pads single-digit results, so 5 becomes "05".
        sReturn = UCase(Left(IBAN, 2)) & Vb6Format(CheckDigit, "00") & Mid(IBAN, 5)
        Return sReturn
    End Function

End Module
