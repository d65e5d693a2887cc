' Merges one database record into another of the same table, carrying stock, position, bank and
' cash balances and option references over to the target, and supplies helpers for check digits,
' rounding and SQL date literals. AggrRec drives the merge: it validates source and target,
' rewrites balance tables chosen by table name, repoints user options through ReplaceOptionLinks,
' optionally deletes the source, logs, and recomputes current balances and costs. Text comparison
' is case-insensitive for the whole module, so table-name tests such as the GRARTICLE check also
' match GRArticle. The rounding and date helpers are independent of the merge and return strings.
Option Compare Text

Imports SAFTypeLib

Partial Public Module SAFServFunctions

#Region "System Object Functions"

    ''' <summary>
    ''' Merges record ObjID into the record given by the TargetID parameter and returns True on
    ''' success, or when both IDs are equal, in which case nothing is changed. On failure it returns
    ''' False and writes a translated message to the ErrText parameter; database statements already
    ''' run before the failure are not undone here.
    ''' </summary>
    Public Function AggrRec(ByRef obj As ISAFObject, ByVal ObjID As Integer, ByRef Params As ISAFParams) As Boolean
        Dim sTmpTable As String = ""
        Dim sRes As String = ""
        Dim sNewCode As String = ""
        Dim sOldCode As String = ""
        Dim lTargetID As Integer
        Dim oAuxObj As SAFTypeLib.ISAFObject
        Dim oAuxObj2 As SAFTypeLib.ISAFObject
        Dim oParams As SAFTypeLib.ISAFParams
        Dim sSessionName As String = ""
        Dim sNextField As String = ""
        Dim sLink As String = ""
        'Assume function fails
        On Error GoTo L_Exit
        ' Preset to the generic failure text so that every jump to L_Exit reports an error. It
        ' is cleared only on the success path.
        sRes = obj.SAFConnect.Parent.Translate("Err_AggrRec", SAFLanguageEnum.enumLangEng, SAFLanguageEnum.enumLangDefault)
        lTargetID = CInt(ParamsValue(Params, "TargetID"))
        If obj Is Nothing Or ObjID = 0 Or lTargetID = 0 Then GoTo L_Exit
        If ObjID <> lTargetID Then
            ' Positions obj on the source row, whose fields (IDGRUnit, QuantityType, Category,
            ' code) are read from here on, while oAuxObj holds the target row.
            If obj.Find("ID = " & ObjID, SAFFindDirectionEnum.enumFindFirst) = False Then
                sRes = sRes & " - " & obj.SAFConnect.Parent.Translate("Err_TargetNotFound", SAFLanguageEnum.enumLangEng, SAFLanguageEnum.enumLangDefault)
                GoTo L_Exit
            End If
            sSessionName = CStr(obj.Attributes(ISAFObjectAttributeEnum.enumObjectName))
            oAuxObj = obj.SAFConnect.Parent.InitObject(sSessionName, "", "ID = " & lTargetID, "", SAFRecordSetType.enumDynamicRecordSet)
            ' A missing target stops the merge before anything is changed.
            If oAuxObj Is Nothing OrElse oAuxObj.EOF Then GoTo L_Exit
            ' Because of Option Compare Text this matches any casing of the name. Articles merge
            ' only when unit and quantity type agree, and the source's GRArtCompletion rows are
            ' dropped rather than moved to the target.
            If sSessionName = "GRARTICLE" Then
                If Not oAuxObj.EOF Then
                    'The same owner and the same type are required
                    If CInt(oAuxObj.Field("IDGRUnit")) <> CInt(obj.Field("IDGRUnit")) Then
                        sRes = sRes & " - " & obj.SAFConnect.Parent.Translate("Err_DiffUnits", SAFLanguageEnum.enumLangEng, SAFLanguageEnum.enumLangDefault)
                        GoTo L_Exit
                    End If
                    If CStr(oAuxObj.Field("QuantityType")) <> CStr(obj.Field("QuantityType")) Then
                        sRes = sRes & " - " & obj.SAFConnect.Parent.Translate("Err_DiffType", SAFLanguageEnum.enumLangEng, SAFLanguageEnum.enumLangDefault)
                        GoTo L_Exit
                    End If
                End If
                'Remove foreign key
                obj.SAFConnect.ExecuteSQL("DELETE FROM GRArtCompletion WHERE IDGRArticle = " & ObjID, SQLExecuteEnum.enumNormalSQLExecution)
            End If
            ' Category tables (names ending in Cat, except CRCapitalAssetsCat) need equal Category
            ' values; rows in the companion table named with a Rel suffix are then repointed from
            ' the source ID column value to the target ID.
            If Right(sSessionName, 3) = "Cat" And sSessionName <> "CRCapitalAssetsCat" Then
                'The same category is required
                If Not oAuxObj.EOF Then
                    If CStr(oAuxObj.Field("Category")) <> CStr(obj.Field("Category")) Then
                        sRes = sRes & " - " & obj.SAFConnect.Parent.Translate("Err_DiffCategory", SAFLanguageEnum.enumLangEng, SAFLanguageEnum.enumLangDefault)
                        GoTo L_Exit
                    Else
                        obj.SAFConnect.ExecuteSQL("UPDATE " & sSessionName & "Rel SET ID" & sSessionName & "=" & CStr(oAuxObj.Field("ID")) & " WHERE ID" & sSessionName & "=" & CStr(obj.Field("ID")), SQLExecuteEnum.enumUpdateSQLExecution)
                    End If
                End If
            End If
            ' Store balances are keyed by article and store: for an article merge sNextField is
            ' the article column being merged and sLink the store column, and the reverse for a
            ' store merge.
            If sSessionName = "GRArticle" Or sSessionName = "DRStore" Then
                If sSessionName = "GRArticle" Then
                    sNextField = "IDGRArticle"
                    sLink = "IDDRStore"
                Else
                    sNextField = "IDDRStore"
                    sLink = "IDGRArticle"
                End If
                Randomize()
                ' The random suffix from 1 to 10000 gives each merge its own work table, which
                ' holds the source's flows summed per DocDate and link value.
                sTmpTable = "TmpDBalanceStore" & CStr(Int((10000 * Rnd()) + 1))
                obj.SAFConnect.ExecuteSQL("SELECT DocDate, " & sLink & ", Sum(DebitQFlow) AS DQ, Sum(CreditQFlow) AS CQ, Sum(DebitFlowBase) AS DFB, Sum(CreditFlowBase) AS CFB, Sum(DebitFlowRef) AS DFR, Sum(CreditFlowRef) AS CFR INTO " & sTmpTable & " FROM DBalanceStore WHERE " & sNextField & " = " & CStr(ObjID) & " GROUP BY DocDate, " & sLink, SQLExecuteEnum.enumNormalSQLExecution)
                ' Adds the summed source flows onto target rows with the same DocDate and link
                ' value. Example: source DQ 5 on a date where the target row has DebitQFlow 3
                ' gives 8.
                obj.SAFConnect.ExecuteSQL("UPDATE A SET DebitQFlow = A.DebitQFlow + B.DQ, CreditQFlow = A.CreditQFlow + B.CQ, DebitFlowBase = A.DebitFlowBase + B.DFB, CreditFlowBase = A.CreditFlowBase + B.CFB, DebitFlowRef = A.DebitFlowRef + B.DFR, CreditFlowRef = A.CreditFlowRef + B.CFR FROM DBalanceStore A INNER JOIN " & sTmpTable & " B ON A." & sLink & " = B." & sLink & " WHERE A.DocDate = B.DocDate AND A." & sNextField & " = " & CStr(lTargetID), SQLExecuteEnum.enumNormalSQLExecution)
                ' Source rows with no target row for the same DocDate and link are only re-keyed
                ' to the target, so nothing is added twice.
                obj.SAFConnect.ExecuteSQL("UPDATE A SET " & sNextField & " = " & CStr(lTargetID) & " FROM DBalanceStore A  WHERE A." & sNextField & " = " & CStr(ObjID) & " AND Not Exists (SELECT * FROM DBalanceStore X WHERE A.DocDate = X.DocDate AND X." & sLink & " = A." & sLink & " AND X." & sNextField & " = " & CStr(lTargetID) & ")", SQLExecuteEnum.enumNormalSQLExecution)
                ' The source rows still left were already added into target rows two steps above,
                ' so they are removed.
                obj.SAFConnect.ExecuteSQL("DELETE FROM DBalanceStore WHERE " & sNextField & " = " & CStr(ObjID), SQLExecuteEnum.enumNormalSQLExecution)
                If Trim(sTmpTable) <> "" Then obj.SAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & sTmpTable & "', N'U') IS NOT NULL DROP TABLE " & sTmpTable, SQLExecuteEnum.enumNormalSQLExecution)
                ' Outside IndexedView mode the source's current-balance rows are deleted; the
                ' target's are rebuilt by Update_DCurBalance after the merge.
                If CStr(obj.SAFConnect.Execute("BalanceMode", Nothing)) <> "IndexedView" Then
                    obj.SAFConnect.ExecuteSQL("DELETE FROM DCurBalanceStore WHERE " & sNextField & " = " & CStr(ObjID), SQLExecuteEnum.enumNormalSQLExecution)
                End If
            ElseIf sSessionName = "DRPosition" Then
                ' For positions only the source's current balance rows are removed; no flows are
                ' moved.
                obj.SAFConnect.ExecuteSQL("delete from DCurPosBalance where IDDRPosition=" & CStr(ObjID), SQLExecuteEnum.enumQuerySQL)
            ElseIf sSessionName = "GRBankAccount" Or sSessionName = "VRCashDesk" Then
                If sSessionName = "GRBankAccount" Then
                    sTmpTable = "VBalanceBank"
                Else
                    sTmpTable = "VBalanceCash"
                End If
                ' Same pattern without a work table: source flows are added to target rows with
                ' the same DocDate and currency, unmatched source rows are copied under the target
                ' ID, then all source rows are deleted.
                obj.SAFConnect.ExecuteSQL("UPDATE A SET DebitFlow = A.DebitFlow + B.DebitFlow, DebitFlowBase = A.DebitFlowBase + B.DebitFlowBase, DebitFlowRef = A.DebitFlowRef + B.DebitFlowRef, CreditFlow = A.CreditFlow + B.CreditFlow, CreditFlowBase = A.CreditFlowBase + B.CreditFlowBase, CreditFlowRef = A.CreditFlowRef + B.CreditFlowRef FROM " & sTmpTable & " A INNER JOIN " & sTmpTable & " B ON A.IDGRCurrency = B.IDGRCurrency WHERE A.DocDate = B.DocDate AND A.ID" & sSessionName & " = " & CStr(lTargetID) & " AND B.ID" & sSessionName & " = " & CStr(ObjID), SQLExecuteEnum.enumNormalSQLExecution)
                obj.SAFConnect.ExecuteSQL("INSERT INTO " & sTmpTable & " (DocDate, DebitFlow, DebitFlowBase, DebitFlowRef, CreditFlow, CreditFlowBase, CreditFlowRef, IDGRCurrency, ID" & sSessionName & ") SELECT A.DocDate, A.DebitFlow, A.DebitFlowBase, A.DebitFlowRef, A.CreditFlow, A.CreditFlowBase, A.CreditFlowRef, A.IDGRCurrency, " & CStr(lTargetID) & " FROM " & sTmpTable & " A WHERE A.ID" & sSessionName & " = " & CStr(ObjID) & " AND Not Exists (SELECT * FROM " & sTmpTable & " X WHERE X.DocDate = A.DocDate AND X.IDGRCurrency = A.IDGRCurrency AND X.ID" & sSessionName & " = " & CStr(lTargetID) & ")", SQLExecuteEnum.enumUpdateSQLExecution)
                obj.SAFConnect.ExecuteSQL("DELETE FROM " & sTmpTable & " WHERE ID" & sSessionName & " = " & CStr(ObjID), SQLExecuteEnum.enumNormalSQLExecution)
            End If
            ' The target code is kept for the log text before the target object is released.
            sNewCode = CStr(oAuxObj.Field("code"))
            oAuxObj = Nothing
            ' After switching obj's ID attribute to the target, any error the object recorded is
            ' read from its error description and aborts the merge.
            obj.Attributes(ISAFObjectAttributeEnum.enumID) = lTargetID
            'Errors were not raised
            sRes = CStr(obj.Attributes(ISAFObjectAttributeEnum.enumErrDescription))
            If sRes <> "" Then GoTo L_Exit
            ' Later failures report the generic text again.
            sRes = obj.SAFConnect.Parent.Translate("Err_AggrRec", SAFLanguageEnum.enumLangEng, SAFLanguageEnum.enumLangDefault)

            ' User options that held the source ID now hold the target ID.
            If ReplaceOptionLinks(obj.SAFConnect, sSessionName, ObjID, lTargetID) = False Then GoTo L_Exit

            sOldCode = CStr(obj.Field("code"))
            ' The source row itself is deleted only when the Delete parameter is true; otherwise
            ' it remains, with its balances already moved.
            If CBool(ParamsValue(Params, "Delete")) = True Then
                obj.SAFConnect.ExecuteSQL("DELETE FROM " & sSessionName & " WHERE ID=" & CStr(ObjID), SQLExecuteEnum.enumNormalSQLExecution)
            End If
            ' A log entry is written only when the audit setting for this table returns flag 16.
            If obj.SAFConnect.GetAudit(0, "REGISTER", sSessionName, 0, 16) = 16 Then
                obj.SAFConnect.WriteLog(SAFTypeLib.LogActionEnum.enumAggr, sSessionName, ObjID, sSessionName & " Aggregated/Deleted (into: " & sNewCode & ")", sOldCode, 0)
            End If
            ' Rebuilds the target's current balance, then runs CountCost, passing the target ID
            ' for an article merge and an empty Filter for a store merge.
            If sSessionName = "GRArticle" Or sSessionName = "DRStore" Then
                oParams = obj.SAFConnect.Parent.newISAFParams
                ParamsValue(oParams, "FieldName") = sNextField
                ParamsValue(oParams, "FieldValue") = lTargetID
                obj.SAFConnect.Execute("Update_DCurBalance", oParams)
                oParams = Nothing
                oParams = obj.SAFConnect.Parent.newISAFParams
                If sSessionName = "GRArticle" Then
                    ParamsValue(oParams, "ID", "1") = lTargetID
                Else
                    ParamsValue(oParams, "Filter") = ""
                End If
                oAuxObj2 = obj.SAFConnect.Parent.NewObject("GRArticle")
                oAuxObj2.Execute("CountCost", oParams, 0)
                oParams = Nothing
                oAuxObj2 = Nothing
            End If
        End If

        ' Also reached directly when ObjID equals TargetID, so a merge into itself reports success
        ' without changes.
        sRes = ""
        AggrRec = True
L_Exit:
        ' Errors during cleanup are ignored so that a failing step cannot skip writing the message
        ' back.
        On Error Resume Next
        If sRes <> "" Then
            ParamsValue(Params, "ErrText") = sRes
        End If
        oAuxObj = Nothing
    End Function

    ''' <summary>
    ''' Repoints user options whose value equals the old ID text to newID, limited to options that
    ''' SAFOptionList declares as Type ID for this table; a newID of 0 clears them to an empty
    ''' string. ResetOptions runs after the update. Returns False when TableName is blank, ID is 0
    ''' or any call raises an error.
    ''' </summary>
    Public Function ReplaceOptionLinks(ByRef SAFConnect As ISAFConnect, TableName As String, ID As Integer, Optional newID As Integer = 0) As Boolean
        On Error GoTo ReplacementError
        If Trim(TableName) = "" Or ID = 0 Then Exit Function
        SAFConnect.ExecuteSQL("UPDATE O  SET OptValue=" + If(newID = 0, "''", CStr(newID)) +
                " FROM SAFUserOption O, SAFOptionList L WHERE O.Category=L.Category AND O.Name=L.Name AND O.OptValue='" + CStr(ID) +
                "' AND L.TableName='" + Trim(TableName).Replace("'", "''") + "' AND L.Type='ID'", SQLExecuteEnum.enumUpdateSQLExecution)

        SAFConnect.Execute("ResetOptions", Nothing)
        ReplaceOptionLinks = True
        Exit Function
ReplacementError:
        ReplaceOptionLinks = False
        Exit Function
    End Function

    ' ***************************************
    ' * Return 9 figures by adding next to *
    ' * last figure one digit correctionary *
    ' ***************************************
    Public Function SetTargetFigure(ByVal SourceString As String) As String
        Dim lString As Integer
        Dim i As Integer
        Dim lValue As Integer
        Dim lModul As Integer

        lValue = 0
        lString = Len(SourceString)

        ' Weights every character except the last, reading leftward from the second-to-last with
        ' weights 7, 3, 1 repeating (i Mod 3 of 1, 2, 0).
        For i = 1 To lString - 1
            Select Case (i Mod 3)
                Case 0
                    lValue = CInt(lValue + VB6Helper.VB6Helper.Vb6Format(Mid(SourceString, lString - (i), 1), "0"))
                Case 2

                    lValue = CInt(lValue + (3 * VB6Helper.VB6Helper.Vb6Format(Mid(SourceString, lString - i, 1), "0")))
                Case Else
                    lValue = CInt(lValue + (7 * VB6Helper.VB6Helper.Vb6Format(Mid(SourceString, lString - i, 1), "0")))
            End Select
        Next

        ' The value ranges from 1 to 10, and Right keeps only its last digit, so 10 becomes 0.
        ' Example: 1230 gives 3*7 + 2*3 + 1*1 = 28, and 10 - 8 = 2, so the result is 1232.
        lModul = 10 - (lValue Mod 10)

        SetTargetFigure = Mid(SourceString, 1, lString - 1) & Right(lModul, 1)
    End Function

    ''' <summary>
    ''' A positive tPos formats to that many decimals; zero or negative rounds to a multiple of 10
    ''' to the power of the absolute value of tPos. Example: tPos -2 makes lFactor 100, so 1234.5
    ''' becomes 12.345, formats to 12 and returns 1200. The result is a string.
    ''' </summary>
    Public Function Round(ByVal tInVal As Object, Optional ByVal tPos As Integer = 0) As Object
        Dim tLValue As Object
        Dim lFactor As Double
        Dim i As Integer
        Dim tFormat As String

        tFormat = ""


        If tPos > 0 Then
            tFormat = "0." & New String("0"c, tPos)
            Round = VB6Helper.VB6Helper.Vb6Format(tInVal, tFormat)
        Else
            lFactor = 0.1
            ' The loop runs one more time than the absolute value of tPos, which is why the factor
            ' starts at 0.1: tPos 0 gives factor 1.
            For i = 0 To System.Math.Abs(tPos)
                lFactor = lFactor * 10
            Next
            tLValue = CDec(tInVal) / lFactor

            tLValue = VB6Helper.VB6Helper.Vb6Format(tLValue, "0")

            Round = Trim(CStr(CDec(tLValue) * lFactor))
        End If
    End Function

    ''' <summary>
    ''' Works like Round, except that EURMode always yields two decimals whatever RoundPos is. A
    ''' non-positive RoundPos rounds to 10 to the power of its absolute value, so RoundPos -2 turns
    ''' 1234 into 1200.
    ''' </summary>
    Public Function TSDRound(EURMode As Boolean, InVal As Object, Optional RoundPos As Integer = 0) As Object
        'RoundPos = -4 : Format 0 (always)
        'RoundPos = -3 : Format 0 (always)
        'RoundPos = -2 : Format 0 (always)
        'RoundPos = -1 : Format 0 (always)
        'RoundPos = 0 : Format 0 (always)
        'RoundPos = 2 : Format 2
        'RoundPos = 4 : Format 4
        Dim x As Double, v As Object
        Dim i As Integer
        Dim Q As String
        Q = ""

        If EURMode Then
            TSDRound = VB6Helper.VB6Helper.Vb6Format(InVal, "0.00")
        Else
            If (RoundPos > 0) Then
                Q = "0." & New String("0"c, RoundPos)
                TSDRound = VB6Helper.VB6Helper.Vb6Format(InVal, Q)
            Else
                x = 0.1

                For i = 0 To System.Math.Abs(RoundPos)
                    x = x * 10
                Next

                v = CDec(InVal) / x

                v = VB6Helper.VB6Helper.Vb6Format(v, "0")

                TSDRound = Trim(CStr(CDec(v) * x))
            End If
        End If

    End Function

    ''' <summary>
    ''' Builds a quoted SQL literal in the form 'yyyy-MM-ddTHH:mm:ss', with the time fixed at
    ''' midnight unless WithTime is set. Nothing counts as OLE Automation date 0, an ISAFParams
    ''' contributes its value, and plain numbers are read as OLE Automation dates.
    ''' </summary>
    Public Function SQLDate(InDate As Object, Optional WithTime As Boolean = False, Optional MSSQLFormat As Boolean = False) As String
        If InDate Is Nothing Then
            InDate = 0
        ElseIf TypeOf InDate Is ISAFParams Then
            InDate = ParamsValue(CType(InDate, ISAFParams))
        End If

        If Not IsDate(InDate) AndAlso IsNumeric(InDate) = True Then
            InDate = DateTime.FromOADate(CDbl(InDate))
        ElseIf IsDate(InDate) Then
            ' A Date whose binary form is 0, the default value, is passed through ToOADate and
            ' back, which gives the same OLE Automation base date as the Nothing case.
            If CDate(InDate).ToBinary() = 0 Then
                InDate = DateTime.FromOADate(CDate(InDate).ToOADate)
            End If
        End If

        If WithTime Then
            ' The backslash escapes make every separator literal, so the current culture cannot
            ' change them.
            SQLDate = CDate(InDate).ToString("\'yyyy\-MM\-dd\THH\:mm\:ss\'")
        Else
            SQLDate = CDate(InDate).ToString("\'yyyy\-MM\-dd\T00\:00\:00\'")
        End If
    End Function

#End Region
End Module
