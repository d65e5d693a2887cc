' Turns single digits into number words for several language codes and offers helpers that probe
' the database and clean up ID-reference fields on an SAF object. IntegerAsText builds one word
' from a digit plus a caller-supplied suffix, and ChrWConv post-processes text for the LAT and LIT
' codes. ExistsTable and RunQuery report success or failure as a Boolean instead of raising
' errors. CheckIDFields walks an object's fields, corrects single and list ID references against
' the database, and always ends by copying an ID attribute from the object to its connection.
Option Compare Text

Partial Public Module SAFServFunctions

#Region "Column Functions"
  ''' <summary>
  ''' Returns the word for one digit joined to sText, where sText selects the form such as a teen or
  ''' tens suffix. Digit 0 yields the word for ten, not zero. A fractional iCntr or one outside 0–9
  ''' matches no case and yields an empty string.
  ''' </summary>
  Private Function IntegerAsText(ByVal iCntr As Decimal,
                                 ByVal sText As String,
                                 Optional ByVal ConvLang As String = "") As String

    Dim ItemText As String = ""

    ' Option Compare Text makes these language-code and suffix comparisons case-insensitive. Any
    ' code other than ENG, LAT or LIT, including the empty default, falls through to the final
    ' table.
    If ConvLang = "ENG" Then
      Select Case iCntr
        Case 1
          ' Suffixes are compared trimmed but appended as given. For example, iCntr 3 with "teen "
          ' gives "thir" & "teen " = "thirteen ", keeping the caller's trailing space.
          If Trim(sText) = "teen" Then
            ItemText = "eleven "
          Else
            ItemText = "one" & sText
            End If
        Case 2
          If Trim(sText) = "teen" Then
            ' The irregular forms are returned whole and ignore sText. For example, 2 with "ty"
            ' gives "twenty " rather than "two" & "ty".
            ItemText = "twelve "
          ElseIf Trim(sText) = "ty" Then
            ItemText = "twenty "
          Else
            ItemText = "two" & sText
            End If
        Case 3
          If Trim(sText) = "teen" Or Trim(sText) = "ty" Then
            ItemText = "thir" & sText
          Else
            ItemText = "three" & sText
            End If
        Case 4
          If Trim(sText) = "ty" Then
            ItemText = "forty "
          Else
            ItemText = "four" & sText
            End If
        Case 5
          If Trim(sText) = "teen" Or Trim(sText) = "ty" Then
            ItemText = "fif" & sText
          Else
            ItemText = "five" & sText
            End If
        Case 6
          ItemText = "six" & sText
        Case 7
          ItemText = "seven" & sText
        Case 8
          If Trim(sText) = "teen" Or Trim(sText) = "ty" Then
            ItemText = "eigh" & sText
          Else
            ItemText = "eight" & sText
            End If
        Case 9
          ItemText = "nine" & sText
        Case 0
          ItemText = "ten" & sText
        End Select
    ElseIf ConvLang = "LAT" Then
      Select Case iCntr
        Case 1
          ' With "padsmit" the stem is joined directly, so 4 gives "četrpadsmit". With "simti",
          ' digit 1 returns "simts " alone and drops the suffix.
          If Trim(sText) = "padsmit" Then
            ItemText = "vien" & sText
          ElseIf Trim(sText) = "desmit" Then
            ItemText = "viens " & sText
          ElseIf Trim(sText) = "simti" Then
            ItemText = "simts "
          Else
            ItemText = "viens" & sText
            End If
        Case 2
          If Trim(sText) = "padsmit" Then
            ItemText = "div" & sText
          ElseIf Trim(sText) = "desmit" Then
            ItemText = "div" & sText
          Else
            ItemText = "divi" & sText
            End If
        Case 3
          If Trim(sText) = "padsmit" Then
            ItemText = "trīs" & sText
          ElseIf Trim(sText) = "desmit" Then
            ItemText = "trīs" & sText
          Else
            ItemText = "trīs" & sText
            End If
        Case 4
          If Trim(sText) = "padsmit" Then
            ItemText = "četr" & sText
          ElseIf Trim(sText) = "desmit" Then
            ItemText = "četr" & sText
          Else
            ItemText = "četri" & sText
            End If
        Case 5
          If Trim(sText) = "padsmit" Then
            ItemText = "piec" & sText
          ElseIf Trim(sText) = "desmit" Then
            ItemText = "piec" & sText
          Else
            ItemText = "pieci" & sText
            End If
        Case 6
          If Trim(sText) = "padsmit" Then
            ItemText = "seš" & sText
          ElseIf Trim(sText) = "desmit" Then
            ItemText = "seš" & sText
          Else
            ItemText = "seši" & sText
            End If
        Case 7
          If Trim(sText) = "padsmit" Then
            ItemText = "septiņ" & sText
          ElseIf Trim(sText) = "desmit" Then
            ItemText = "septiņ" & sText
          Else
            ItemText = "septiņi" & sText
            End If
        Case 8
          If Trim(sText) = "padsmit" Then
            ItemText = "astoņ" & sText
          ElseIf Trim(sText) = "desmit" Then
            ItemText = "astoņ" & sText
          Else
            ItemText = "astoņi" & sText
            End If
        Case 9
          If Trim(sText) = "padsmit" Then
            ItemText = "deviņ" & sText
          ElseIf Trim(sText) = "desmit" Then
            ItemText = "deviņ" & sText
          Else
            ItemText = "deviņi" & sText
            End If
        Case 0
          ItemText = "desmit" & sText
        End Select
    ElseIf ConvLang = "LIT" Then
      Select Case iCntr
        Case 1
          ' Lithuanian teens are formed from "olika". For example, 1 gives "vienuolika", while 2
          ' and 3 return the fixed words "dvylika " and "trylika ".
          If Trim(sText) = "olika" Then
            ItemText = "vienu" & sText
          ElseIf Trim(sText) = "dešimt" Then
            ItemText = "vienas " & sText
          ElseIf Trim(sText) = "šimtai" Then
            ItemText = "vienas" & sText
          Else
            ItemText = "vienas" & sText
            End If
        Case 2
          If Trim(sText) = "olika" Then
            ItemText = "dvylika "
          ElseIf Trim(sText) = "dešimt" Then
            ItemText = "dvi" & sText
          ElseIf Trim(sText) = "šimtai" Then
            ItemText = "du" & sText
          Else
            ItemText = "du" & sText
            End If
        Case 3
          If Trim(sText) = "olika" Then
            ItemText = "trylika "
          ElseIf Trim(sText) = "dešimt" Then
            ItemText = "tris" & sText
          ElseIf Trim(sText) = "šimtai" Then
            ItemText = "trys" & sText
          Else
            ItemText = "trys" & sText
            End If
        Case 4
          If Trim(sText) = "olika" Then
            ItemText = "keturi" & sText
          ElseIf Trim(sText) = "dešimt" Then
            ItemText = "keturias" & sText
          ElseIf Trim(sText) = "šimtai" Then
            ItemText = "keturi" & sText
          Else
            ItemText = "keturi" & sText
            End If
        Case 5
          If Trim(sText) = "olika" Then
            ItemText = "penki" & sText
          ElseIf Trim(sText) = "dešimt" Then
            ItemText = "penkias" & sText
          ElseIf Trim(sText) = "šimtai" Then
            ItemText = "penki" & sText
          Else
            ItemText = "penki" & sText
            End If
        Case 6
          If Trim(sText) = "olika" Then
            ItemText = "šeši" & sText
          ElseIf Trim(sText) = "dešimt" Then
            ItemText = "šešias" & sText
          ElseIf Trim(sText) = "šimtai" Then
            ItemText = "šeši" & sText
          Else
            ItemText = "šeši" & sText
            End If
        Case 7
          If Trim(sText) = "olika" Then
            ItemText = "septyni" & sText
          ElseIf Trim(sText) = "dešimt" Then
            ItemText = "septynias" & sText
          ElseIf Trim(sText) = "šimtai" Then
            ItemText = "septyni" & sText
          Else
            ItemText = "septyni" & sText
            End If
        Case 8
          If Trim(sText) = "olika" Then
            ItemText = "aštuoni" & sText
          ElseIf Trim(sText) = "dešimt" Then
            ItemText = "aštuonias" & sText
          ElseIf Trim(sText) = "šimtai" Then
            ItemText = "aštuoni" & sText
          Else
            ItemText = "aštuoni" & sText
            End If
        Case 9
          If Trim(sText) = "olika" Then
            ItemText = "devyni" & sText
          ElseIf Trim(sText) = "dešimt" Then
            ItemText = "devynias" & sText
          ElseIf Trim(sText) = "šimtai" Then
            ItemText = "devyni" & sText
          Else
            ItemText = "devyni" & sText
            End If
        Case 0
          ItemText = "dešimt" & sText
        End Select
    Else
      Select Case iCntr
        Case 1
          ItemText = "üks" & sText
        Case 2
          ItemText = "kaks" & sText
        Case 3
          ItemText = "kolm" & sText
        Case 4
          ItemText = "neli" & sText
        Case 5
          ItemText = "viis" & sText
        Case 6
          ItemText = "kuus" & sText
        Case 7
          ItemText = "seitse" & sText
        Case 8
          ItemText = "kaheksa" & sText
        Case 9
          ItemText = "üheksa" & sText
        Case 0
          ItemText = "kümme" & sText
        End Select
      End If
    Return ItemText
  End Function

  ''' <summary>
  ''' For LAT or LIT, runs eight binary, case-sensitive replacements over the lowercase and
  ''' uppercase letters listed. Any other code returns Text unchanged.
  ''' </summary>
  Private Function ChrWConv(ByVal Text As String, ByVal LangC As String) As String
    Dim StrResult As String = ""

    Select Case LangC
      Case "LAT", "LIT"
        ' CompareMethod.Binary is needed because the module's Option Compare Text would otherwise
        ' make these replacements case-insensitive.
        StrResult = Replace(Text, "š", "š", 1, -1, CompareMethod.Binary)
        StrResult = Replace(StrResult, "ī", "ī", 1, -1, CompareMethod.Binary)
        StrResult = Replace(StrResult, "č", "č", 1, -1, CompareMethod.Binary)
        StrResult = Replace(StrResult, "ņ", "ņ", 1, -1, CompareMethod.Binary)

        StrResult = Replace(StrResult, "Š", "Š", 1, -1, CompareMethod.Binary)
        StrResult = Replace(StrResult, "Ī", "Ī", 1, -1, CompareMethod.Binary)
        StrResult = Replace(StrResult, "Č", "Č", 1, -1, CompareMethod.Binary)
        StrResult = Replace(StrResult, "Ņ", "Ņ", 1, -1, CompareMethod.Binary)
        ChrWConv = StrResult
      Case Else
        ChrWConv = Text
    End Select
  End Function
#End Region

#Region "Exists"

  ''' <summary>
  ''' Returns True when a one-row SELECT against TableName opens and its EOF can be read, even if
  ''' the table has no rows. Any error raised on the way returns False.
  ''' </summary>
  Public Function ExistsTable(ByRef mSAFConnect As SAFTypeLib.ISAFConnect, ByVal TableName As String) As Boolean
    Dim objSAF As SAFTypeLib.ISAFObject
    On Error GoTo ErrH
    ' TableName is concatenated straight into the SQL, so it must already be a valid table
    ' expression.
    objSAF = mSAFConnect.Parent.InitObject("SELECT TOP 1 * FROM " & TableName, , , , SAFTypeLib.SAFRecordSetType.ssRSTdynamic)
    If objSAF.EOF Then
    End If
    Return True

ErrH:
    Return False
  End Function

  ''' <summary>
  ''' Runs QueryText through the same dynamic recordset path as ExistsTable. It returns True if
  ''' opening and reading EOF raise no error, and False on any error.
  ''' </summary>
  Public Function RunQuery(ByRef mSAFConnect As SAFTypeLib.ISAFConnect, ByVal QueryText As String) As Boolean
    Dim objSAF As SAFTypeLib.ISAFObject
    On Error GoTo ErrH
    objSAF = mSAFConnect.Parent.InitObject(QueryText, , , , SAFTypeLib.SAFRecordSetType.ssRSTdynamic)
    If objSAF.EOF Then
    End If
    Return True

ErrH:
    Return False
  End Function
#End Region

#Region "CheckIDFields"
  'PURPOSE: Pārbauda IDF laukiem, vai norādes uz ērtībām atbilst faktiskajai ērtībai
  Public Sub CheckIDFields(ByRef SAFObj As SAFTypeLib.ISAFObject)
    Dim FieldName As String = ""
    Dim strIDs As String = ""
    Dim objSAFX As SAFTypeLib.ISAFObject
    Dim objField As SAFTypeLib.ISAFField
    Dim objFields As SAFTypeLib.ISAFFields

    Dim ItemTableName As String = ""

    strIDs = ""
    On Error GoTo GetOut

    ' On Oracle connections the object is updated before its fields are read.
    If SAFObj.SAFConnect.DBType = SAFTypeLib.DBTypeEnum.ssDBorcl Then
      SAFObj.Update()
    End If
    objFields = SAFObj.Fields

    'parbauda visus objekta laukus, kam ir norāde uz ieraksta ērtību
    For Each objField In objFields
      ' The name is upper-cased, but the later Left, Right and Select Case comparisons still match
      ' mixed-case literals such as "IDs" and "ArtCompanyIDs" because of Option Compare Text.
      FieldName = UCase(objField.Name)

      ' Field type 1000 and the object's own ID column are skipped.
      If objField.FType <> 1000 And FieldName <> "ID" Then

        'pārbauda tās struktūras laukus, kam ir norāde uz ieraksta ērtību
        If Left(FieldName, 2) = "ID" Then
          'ja tabulas ērtības ID atšķiras no skatījumā norādītā, tad ērtības vērtību nomaina ar 0
          If objFields.Exists(Mid(FieldName, 3)) Then

            ' For a field such as IDCOMPANY with a COMPANY field present, compares IDCOMPANY with
            ' COMPANY.ID and zeroes IDCOMPANY when they differ. A null or non-numeric value makes
            ' CInt raise, which jumps to GetOut and skips the remaining fields.
            If CInt(SAFObj(FieldName)) <> CInt(SAFObj(Mid(FieldName, 3) & ".ID")) Then
              SAFObj(FieldName) = 0
            End If
          End If
        ElseIf Right(FieldName, 3) = "IDs" Then
          'apstrādā tās struktūras laukus, kam ir norāde uz ieraksta vairākām ērtībām

          strIDs = SAFObj(FieldName)
          ' Strips spaces and line breaks so that a list typed as "5, 7,\r\n9" becomes "5,7,9".
          strIDs = Replace(Replace(strIDs, " ", "", , , CompareMethod.Text), vbCrLf, "", , , CompareMethod.Text)
          'ja ir norādīti ieraksti, tad pārbauda tos
          If strIDs <> "" Then
            Select Case FieldName
              Case "ArtCompanyIDs"
                ItemTableName = "GRCompany"
              Case "ArtCompanyCatIDs"
                ItemTableName = "GRCompanyCat"
              Case "WorkerIDs"
                ItemTableName = "EREmployee"
              Case "WorkerCatIDs"
                ItemTableName = "EREmployeeCat"
              Case "AccountIDs"
                ItemTableName = "BRAccount"
              Case "DocIDs"
                ItemTableName = "GDocument"
              Case "PartnerIDs"
                ItemTableName = "GRCompany"
              Case "PartnerCatIDs"
                ItemTableName = "GRCompanyCat"
              Case "SellerIDs"
                ItemTableName = "GRCompany"
              Case "SellerCatIDs"
                ItemTableName = "GRCompanyCat"
              Case "ReceiverIDs"
                ItemTableName = "GRCompany"
              Case "SenderStoreIDs"
                ItemTableName = "DRStore"
              Case "SenderStoreCatIDs"
                ItemTableName = "DRStoreCat"
              Case "SeriesIDs"
                ItemTableName = "DRStockReserve"
              Case "ExpenseAccountIDs"
                ItemTableName = "BRAccount"
              Case "MissedPAccountIDs"
                ItemTableName = "WRPayAccount"
              Case "VacationPAccountIDs"
                ItemTableName = "WRPayAccount"
              Case "ExtraPAccountIDs"
                ItemTableName = "WRPayAccount"
              Case Else
                ' Unlisted names drop their last three characters to form the table name. For
                ' example, GRSTOREIDS becomes GRSTORE.
                ItemTableName = Left(FieldName, Len(FieldName) - 3)

            End Select

            'nosaka datubāzes tabulas esamību
            If SAFObj.SAFConnect.Parent.TableInfos.Exists(ItemTableName) Then
              ' Only a comma list of optionally negative integers is passed into the SQL. Any
              ' other text leaves the field unchanged and exits through GetOut, so later fields
              ' are not checked.
              If Not System.Text.RegularExpressions.Regex.IsMatch(strIDs, "^-?[0-9]+(,-?[0-9]+)*$") Then GoTo GetOut
              objSAFX = SAFObj.SAFConnect.Parent.InitObject("select id from " & ItemTableName & " where ID in(" & strIDs & ")", , , , SAFTypeLib.SAFRecordSetType.ssRSTsnapshot)
              ' Rebuilds the list from the IDs the query returns, so IDs with no matching row are
              ' dropped. For example, "5,7,9" with 7 missing becomes "5,9", in the order the rows
              ' come back.
              strIDs = ""
              Do While Not objSAFX.EOF
                ' Starts the list without a leading comma and puts a comma before each later ID.
                strIDs = If(strIDs = "", "", strIDs & ",") & CStr(objSAFX("ID"))
                objSAFX.NextRec()
              Loop
              'lauka vērtību nomaina ar datubāzē esošo vērtību
              SAFObj(FieldName) = strIDs
              objSAFX = Nothing
            End If
          End If
        End If
      End If
    Next
' Reached both after the loop and on any error, so the connection's ssCoSetIDall attribute is
' always set from the object's ssOAsetAllLevels attribute.
GetOut:
    SAFObj.SAFConnect.Attributes(SAFTypeLib.ISAFConnectAttributeEnum.ssCoSetIDall) = SAFObj.Attributes(SAFTypeLib.ISAFObjectAttributeEnum.ssOAsetAllLevels)
  End Sub

#End Region

End Module
