' Turns SAF objects into short code strings and spells money amounts out as words, using three
' functions of one module. GetDXCode picks a code from the object's fields according to its type.
' VerbalSum splits an amount into billions, millions, thousands and units and passes each group to
' BigIntegerAsText, which builds hundreds, tens and units through IntegerAsText. Option Compare
' Text makes every =, Like and Left comparison here case-insensitive. Both public functions trap
' their own errors rather than passing them to the caller.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.VB6Helper.VB6Helper
Imports SAFTypeLib
Partial Public Module SAFServFunctions

       ''' <summary>
       ''' Chooses a code by the upper-cased object type. Most types read the field named by the
       ''' connection's DXCode option for that type, with "Name", "SerialNo" or "Code" passed as the
       ''' default. An error in any branch jumps to SubError before the return value is assigned.
       ''' </summary>
       Public Function GetDXCode(ByRef tmpObj As ISAFObject, Optional ByVal GUIDStr As String = "") As String
           Dim ClsStr, ArticleDXcode As String
           ClsStr = ""
           ArticleDXcode = ""
           On Error GoTo SubError
           With tmpObj
               ClsStr = CStr(.Attributes(ISAFObjectAttributeEnum.saAttrObjType)).ToUpper
               If ClsStr = "GRBANKACCOUNT" Then
                   GetDXCode = .Field(.SAFConnect.GetOption(0, "DXCode", .Attributes(ISAFObjectAttributeEnum.saAttrObjType), "Name", False))
               ElseIf ClsStr = "GRCOMPCONTPERSON" Then
                   If GUIDStr <> "" Then
                       ' A given GUIDStr has its first and last characters dropped, so "{AB12}"
                       ' gives "AB12". A one-character string makes Mid raise an error, which
                       ' leads to SubError.
                       GetDXCode = Mid(GUIDStr, 2, Len(GUIDStr) - 2)
                   Else
                       ' A nonzero company id puts the company's code before the surname.
                       ' Otherwise surname and first name are joined with no separator.
                       If CInt(.Field("IDGRCompany")) <> 0 Then
                           GetDXCode = CStr(.Field("GRCompany.DXCode")) & CStr(.Field("SurName"))
                       Else
                           GetDXCode = CStr(.Field("SurName")) & CStr(.Field("FirstName"))
                       End If
                   End If
               ElseIf ClsStr = "DRSTOCKRESERVE" Then
                   If GUIDStr <> "" Then
                       GetDXCode = Mid(GUIDStr, 2, Len(GUIDStr) - 2)
                   Else
                       ' A linked article puts its code before the serial field's value. Otherwise
                       ' the serial field is returned alone.
                       If CInt(.Field("IDGRArticle")) <> 0 Then
                           ArticleDXcode = CStr(.Field("GRArticle.DXCode"))
                           GetDXCode = ArticleDXcode & CStr(.Field(.SAFConnect.GetOption(0, "DXCode", .Attributes(ISAFObjectAttributeEnum.saAttrObjType), "SerialNo", False)))
                       Else
                           GetDXCode = .Field(.SAFConnect.GetOption(0, "DXCode", .Attributes(ISAFObjectAttributeEnum.saAttrObjType), "SerialNo", False))
                       End If
                   End If
               ElseIf ClsStr = "GRREPORT" Or ClsStr = "SAFFORMS" Then
                   ' The test trims the value and, under text comparison, also accepts "saf", but
                   ' the untrimmed SAFIndex is what gets returned.
                   If Left(Trim(.Field("SAFIndex")), 3) = "SAF" Then
                       GetDXCode = .Field("SAFIndex")
                   Else
                       GetDXCode = .Field(.SAFConnect.GetOption(0, "DXCode", .Attributes(ISAFObjectAttributeEnum.saAttrObjType), "Code", False))
                   End If
               Else
                   GetDXCode = .Field(.SAFConnect.GetOption(0, "DXCode", .Attributes(ISAFObjectAttributeEnum.saAttrObjType), "Code", False))
               End If
           End With
' Errors land here, so the caller gets whatever was last assigned to the function name.
SubError:
       End Function

       ''' <summary>
       ''' Converts an amount to words with the currency and cent names. </summary>
       Public Function VerbalSum(
           ByVal vToConvert As Object,
           ByVal ConvLang As String,
           ByVal CurCode As String,
           Optional ByVal bUpperCase As Boolean = True,
           Optional ByVal sOtherDollar As String = "",
           Optional ByVal sOtherCent As String = "") As String
           ' dBillions is set only when the billions group is nonzero. Otherwise it stays at the
           ' Decimal default of 0, which the later subtractions rely on.
           Dim dBillions, dPart As Decimal
           Dim iMill, iThou As Integer
           Dim bNegative As Boolean
           Dim sCent, sDollar, sCent20, sDollar20, sTmpText As String
           sTmpText = ""
           On Error GoTo ErrVerbalSum
           iMill = 0
           iThou = 0
           dPart = 0
           Dim ConvertedSum As Decimal
           Dim sRet As String = ""

		'Convert amount to decimal with two decimal places
		ConvertedSum = CDec(Round(CDec(vToConvert), 2))

		'Set the requested currency localizations
		sDollar20 = ""
		sDollar = ""
		sCent20 = ""
		sCent = ""

           ' InStr finds "ENG" anywhere in the language code, so any value containing it gets
           ' English currency names. The number words further down test for an exact match
           ' instead.
           If InStr(1, UCase(ConvLang), "ENG", vbTextCompare) Then
               'General ENG yestem for all currencies
               If CurCode = "EEK" Then
                   sDollar = "kroon"
                   sDollar20 = "kroons"
                   sCent = "cent"
                   sCent20 = "cents"
               ElseIf CurCode = "USD" Then
                   sDollar = "dollar"
                   sDollar20 = "dollars"
                   sCent = "cent"
                   sCent20 = "cents"
               ElseIf CurCode = "FIM" Or CurCode = "DEM" Then
                   sDollar = "mark"
                   sDollar20 = "marks"
                   sCent = "penny"
                   sCent20 = "pennies"
               ElseIf CurCode = "LVL" Then
                   sDollar = "lat"
                   sDollar20 = "lats"
                   sCent = "santim"
                   sCent20 = "santims"
               ElseIf CurCode = "LTL" Then
                   sDollar = "lit"
                   sDollar20 = "lits"
                   sCent = "cent"
                   sCent20 = "cents"
               ElseIf CurCode = "EUR" Then
                   sDollar = "euro"
                   sDollar20 = "euros"
                   sCent = "cent"
                   sCent20 = "cents"
               Else
                   ' An unrecognised currency code is used as is for both singular and plural, and
                   ' the cent names stay empty. Only a space then follows the cent digits.
                   sDollar = CurCode
                   sDollar20 = CurCode
               End If
           ElseIf UCase(ConvLang) Like "*L?T*" Then
               ' Codes matching *L?T*, such as LAT or LIT, use the currency code itself and leave
               ' the cent names empty.
               sDollar = CurCode
               sDollar20 = CurCode
           Else
               If CurCode = "EEK" Then
                   sDollar = "kroon"
                   sDollar20 = "krooni"
                   sCent = "sent"
                   sCent20 = "senti"
               ElseIf CurCode = "USD" Then
                   sDollar = "dollar"
                   sDollar20 = "dollarit"
                   sCent = "sent"
                   sCent20 = "senti"
               ElseIf CurCode = "FIM" Or CurCode = "DEM" Then
                   sDollar = "mark"
                   sDollar20 = "marka"
                   sCent = "penn"
                   sCent20 = "penni"
               ElseIf CurCode = "LVL" Then
                   sDollar = "latt"
                   sDollar20 = "latti"
                   sCent = "santiim"
                   sCent20 = "santiimi"
               ElseIf CurCode = "LTL" Then
                   sDollar = "litt"
                   sDollar20 = "litti"
                   sCent = "sent"
                   sCent20 = "senti"
               ElseIf CurCode = "EUR" Then
                   sDollar = "euro"
                   sDollar20 = "eurot"
                   sCent = "sent"
                   sCent20 = "senti"
               Else
                   sDollar = CurCode
                   sDollar20 = CurCode
               End If
           End If

           ' The sign is saved before taking the absolute value, so all the group arithmetic below
           ' works on a positive amount.
           bNegative = ConvertedSum < 0
           ConvertedSum = System.Math.Abs(ConvertedSum)
           ' Amounts below 1 write "zero " in English and "null " in the other languages in place of
           ' the integer words.
           If ConvertedSum > 0.99 Then
               ' After rounding to two places, "> 0.99" means at least 1.00. Int floors the
               ' quotient, so 2,500,000,000,000 gives 2500 billions, which BigIntegerAsText prints
               ' as digits because it exceeds 999.
               dPart = Int(ConvertedSum / 1000000000)
               If dPart > 0 Then
                   dBillions = dPart
                   If ConvLang = "ENG" Then
                       If dPart = 1 Then
                           sRet = sRet & BigIntegerAsText(dBillions, "billion ", ConvLang)
                       Else
                           sRet = sRet & BigIntegerAsText(dBillions, "billions ", ConvLang)
                       End If
                   ElseIf ConvLang = "LAT" Then
                       If dPart = 1 Then
                           sRet = sRet & BigIntegerAsText(dBillions, "miljards ", ConvLang)
                       Else
                           sRet = sRet & BigIntegerAsText(dBillions, "miljardi ", ConvLang)
                       End If
                   ElseIf ConvLang = "LIT" Then
                       If dPart = 1 Then
                           sRet = sRet & BigIntegerAsText(dBillions, "milijardas ", ConvLang)
                       Else
                           sRet = sRet & BigIntegerAsText(dBillions, "milijardai ", ConvLang)
                       End If
                   Else
                       If dPart = 1 Then
                           sRet = sRet & BigIntegerAsText(dBillions, "miljard ", ConvLang)
                       Else
                           sRet = sRet & BigIntegerAsText(dBillions, "miljardit ", ConvLang)
                       End If
                   End If
               End If
               ' Each group subtracts the groups above it before dividing. For 1,234,567.89 this
               ' gives 0 billions and 1 million (singular word), then 234 thousands and 567 units.
               dPart = Int((ConvertedSum - (dBillions * 1000000000)) / 1000000)
               If dPart > 0 Then
                   iMill = CInt(dPart)
                   If ConvLang = "ENG" Then
                       If dPart = 1 Then
                           sRet = sRet & BigIntegerAsText(iMill, "million ", ConvLang)
                       Else
                           sRet = sRet & BigIntegerAsText(iMill, "millions ", ConvLang)
                       End If
                   ElseIf ConvLang = "LAT" Then
                       If dPart = 1 Then
                           sRet = sRet & BigIntegerAsText(iMill, "miljons ", ConvLang)
                       Else
                           sRet = sRet & BigIntegerAsText(iMill, "miljoni ", ConvLang)
                       End If
                   ElseIf ConvLang = "LIT" Then
                       If dPart = 1 Then
                           sRet = sRet & BigIntegerAsText(iMill, "milijonas ", ConvLang)
                       Else
                           sRet = sRet & BigIntegerAsText(iMill, "milijonai ", ConvLang)
                       End If
                   Else
                       If dPart = 1 Then
                           sRet = sRet & BigIntegerAsText(iMill, "miljon ", ConvLang)
                       Else
                           sRet = sRet & BigIntegerAsText(iMill, "miljonit ", ConvLang)
                       End If
                   End If
               End If
               dPart = Int((ConvertedSum - (dBillions * 1000000000 + iMill * 1000000)) / 1000)
               If dPart > 0 Then
                   iThou = CInt(dPart)
                   If ConvLang = "ENG" Then
                       If dPart = 1 Then
                           sRet = sRet & BigIntegerAsText(iThou, "thousand ", ConvLang)
                       Else
                           sRet = sRet & BigIntegerAsText(iThou, "thousand ", ConvLang)
                       End If
                   ElseIf ConvLang = "LAT" Then
                       If dPart = 1 Then
                           sRet = sRet & BigIntegerAsText(iThou, "tūkstotis ", ConvLang)
                       Else
                           sRet = sRet & BigIntegerAsText(iThou, "tūkstoši ", ConvLang)
                       End If
                   ElseIf ConvLang = "LIT" Then
                       If dPart = 1 Then
                           sRet = sRet & BigIntegerAsText(iThou, "tūkstantis ", ConvLang)
                       Else
                           sRet = sRet & BigIntegerAsText(iThou, "tūkstančiai ", ConvLang)
                       End If
                   Else
                       If dPart = 1 Then
                           sRet = sRet & BigIntegerAsText(iThou, "tuhat ", ConvLang)
                       Else
                           sRet = sRet & BigIntegerAsText(iThou, "tuhat ", ConvLang)
                       End If
                   End If
               End If
               ' dPart becomes the 0–999 units value here. The cents step below reuses it.
               dPart = Int(ConvertedSum - (dBillions * 1000000000 + iMill * 1000000 + iThou * 1000))
               ' Units are always appended. A zero remainder produces no digit words, so 1000 ends
               ' with the thousand word.
               sRet = sRet & BigIntegerAsText(dPart, "", ConvLang)
           Else
               ' For amounts under 1, dPart, iMill and iThou are still 0 and dBillions has never
               ' been set. The cents step then takes the whole amount, so 0.05 gives 5.
               sRet = sRet & If(ConvLang = "ENG", "zero ", "null ")
           End If

           ' Kopikad - tuleb lahutada var.txt sisestatud kysnumber (f*1000000000+iMill*1000000+iThou*1000)
           dPart = (ConvertedSum - dBillions * 1000000000 - iMill * 1000000 - iThou * 1000 - dPart) * 100
           ' Values under 10 get a leading zero, so 5 cents becomes "05" and 0 becomes "00".
           If dPart > 9 Then
               sTmpText = CStr(Int(dPart))
           Else
               sTmpText = "0" & CStr(Int(dPart))
           End If

           If ConvLang = "ENG" Then
               ' The number words end with a space, so the currency word follows directly. Only
               ' the first letter of the number words is upper-cased; the sign prefix stays lower
               ' case. Under Option Strict Off, sTmpText = 1 compares numerically, so "01" picks
               ' the singular cent word. Int(ConvertedSum) = 1 does the same for the currency
               ' word.
               sRet = (If(bNegative, "minus ", "")) & (If(bUpperCase, UCase(Left(sRet, 1)) & Mid(sRet, 2), sRet)) & If(Int(ConvertedSum) = 1, sDollar, sDollar20) & " and " & sTmpText & (If(sTmpText = 1, " " & sCent, " " & sCent20))
           ElseIf ConvLang = "LAT" Then
               sRet = (If(bNegative, "- ", "")) & (If(bUpperCase, UCase(Left(sRet, 1)) & Mid(sRet, 2), sRet)) & If(Int(ConvertedSum) = 1, sDollar, sDollar20) & " un " & sTmpText & (If(sTmpText = 1, " " & sCent, " " & sCent20))
               ' The whole finished text, including sign and currency words, is passed through
               ' ChrWConv with the language code.
               sRet = ChrWConv(sRet, "LAT")
           ElseIf ConvLang = "LIT" Then
               sRet = (If(bNegative, "- ", "")) & (If(bUpperCase, UCase(Left(sRet, 1)) & Mid(sRet, 2), sRet)) & If(Int(ConvertedSum) = 1, sDollar, sDollar20) & " ir " & sTmpText & (If(sTmpText = 1, " " & sCent, " " & sCent20))
               sRet = ChrWConv(sRet, "LIT")
           Else
               sRet = (If(bNegative, "miinus ", "")) & (If(bUpperCase, UCase(Left(sRet, 1)) & Mid(sRet, 2), sRet)) & If(Int(ConvertedSum) = 1, sDollar, sDollar20) & " ja " & sTmpText & (If(sTmpText = 1, " " & sCent, " " & sCent20))
           End If
           VerbalSum = sRet
           Exit Function
' Any failure, including a vToConvert that CDec cannot convert, makes the result an empty string.
ErrVerbalSum:
           VerbalSum = ""
       End Function

       ''' <summary>
       ''' Spells a value of 0–999 through IntegerAsText and then appends the group word sText.
       ''' Larger values are written as digits instead. Zero yields just sText.
       ''' </summary>
       Private Function BigIntegerAsText(ByVal iCntr As Decimal, ByVal sText As String, Optional ConvLang As String = "") As String
           Dim sConv As String
           sConv = ""
           Dim iDigit, iHundreds As Decimal
           If iCntr > 999 Then
               ' This branch is reached only for billion counts above 999, since the million and
               ' thousand groups are at most 999.
               sConv = Vb6Format(iCntr, "0 ") & sText
           Else
               ' Traced for 345 in English: the hundreds digit 3 goes out with " hundred ", tens
               ' digit 4 with "ty ", then unit 5 with " ".
               iDigit = Int(iCntr / 100)
               If iDigit > 0 Then
                   ' iHundreds keeps the hundreds digit because iDigit is reused for the tens
                   ' and then the units, and later steps must still subtract the hundreds.
                   iHundreds = iDigit
                   If ConvLang = "ENG" Then
                       sConv = sConv & IntegerAsText(iDigit, " hundred ", ConvLang)
                   ElseIf ConvLang = "LAT" Then
                       sConv = sConv & IntegerAsText(iDigit, " simti ", ConvLang)
                   ElseIf ConvLang = "LIT" Then
                       sConv = sConv & IntegerAsText(iDigit, " šimtai ", ConvLang)
                   Else
                       sConv = sConv & IntegerAsText(iDigit, "sada ", ConvLang)
                   End If
               End If
               ' iDigit still holds the hundreds digit here (or 0), so this step takes the tens
               ' digit out of the remaining 0–99.
               iDigit = Int((iCntr - iDigit * 100) / 10)
               If iDigit > 1 Then
                   If ConvLang = "ENG" Then
                       sConv = sConv & IntegerAsText(iDigit, "ty ", ConvLang)
                   ElseIf ConvLang = "LAT" Then
                       sConv = sConv & IntegerAsText(iDigit, "desmit ", ConvLang)
                   ElseIf ConvLang = "LIT" Then
                       sConv = sConv & IntegerAsText(iDigit, "dešimt ", ConvLang)
                   Else
                       sConv = sConv & IntegerAsText(iDigit, "kümmend ", ConvLang)
                   End If
                   ' The units are found by subtracting the saved hundreds and the tens just found
                   ' from the original value.
                   iDigit = iCntr - iHundreds * 100 - iDigit * 10

                   If iDigit > 0 Then
                       sConv = sConv & IntegerAsText(iDigit, " ", ConvLang)
                   End If
               Else
                   If iDigit > 0 Then
                       ' A tens digit of 1 is a teen. For 215 the unit 5 goes to IntegerAsText
                       ' with the teen suffix.
                       iDigit = iCntr - iHundreds * 100 - iDigit * 10
                       If iDigit > 0 Then
                           If ConvLang = "ENG" Then
                               sConv = sConv & IntegerAsText(iDigit, "teen ", ConvLang)
                           ElseIf ConvLang = "LAT" Then
                               sConv = sConv & IntegerAsText(iDigit, "padsmit ", ConvLang)
                           ElseIf ConvLang = "LIT" Then
                               sConv = sConv & IntegerAsText(iDigit, "olika ", ConvLang)
                           Else
                               sConv = sConv & IntegerAsText(iDigit, "teist ", ConvLang)
                           End If
                       Else
                           ' For exactly 10 the unit value 0 reaches IntegerAsText with a plain
                           ' space.
                           sConv = sConv & IntegerAsText(iDigit, " ", ConvLang)
                       End If
                   Else
                       ' With no tens digit the units are spelled alone. A units value of 0 adds
                       ' nothing, so 300 yields only the hundreds words.
                       iDigit = iCntr - iHundreds * 100 - iDigit * 10
                       If iDigit > 0 Then
                           sConv = sConv & IntegerAsText(iDigit, " ", ConvLang)
                       End If
                   End If
               End If
               ' The group word is appended even when no digit words were produced.
               sConv = sConv & sText
           End If
           BigIntegerAsText = sConv
       End Function

   End Module
