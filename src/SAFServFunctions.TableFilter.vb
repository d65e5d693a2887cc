' Builds a row-security filter for a table type from the current user's stored rights. The table's
' security category and object are read from the server's table info, and the user's active
' condition is fetched from safurights. That condition is then reshaped into one of three forms: a
' comma list of IDs, a full SELECT of IDs for use as a sub-select, or a WHERE fragment whose "#."
' placeholder is replaced by an alias. When the security object differs from the table, the
' condition is first run against that object and rewritten as an ID-column in(...) test. Option
' Compare Text makes every string comparison here case-insensitive, including the EXCL check and
' SecObject <> SAFType.
Option Compare Text

Imports SAFTypeLib

Partial Public Module SAFServFunctions

    '----------------------------------------------------------------------------------------------------
    Public Function GetTableFilter(SAFConnect As ISAFConnect, SAFType As String, Optional IDListOnly As Boolean = False, _
                                   Optional [Alias] As String = "", Optional SubSelect As Boolean = False, _
                                   Optional ByRef ExclusiveFilter As Boolean = False) As String

        GetTableFilter = ""
        Dim FCondition As String = ""

        Dim SQLStr As String = ""
        Dim sUserID As String = "" : Dim iUserID As Integer
        Dim sWhere As String = "" : Dim SecCategory As String = "" : Dim SecObject As String = ""
        Dim IDCol As String = "" : Dim DifSecObject As Boolean = False
        Dim TableInfo As ISAFParams
        Dim FilterRs As ISAFObject
        Dim sTableList As String = ""
        Dim ArrTables() As String : Dim ArrIndex As Integer = 0
        Dim sFromList As String = ""

        On Error GoTo ErrDeny

        ' Non-SQL servers get no filter unless the read-only security override attribute is set;
        ' the jump to ErrExit yields "" or "0" if ExclusiveFilter was passed in True.
        If SAFConnect.Parent.Attributes(SAFServerAttributeEnum.SRVATTR_ISSQL) = False Then
            If SAFConnect.Parent.Attributes(SAFServerAttributeEnum.SRVATTR_READONLY_SECURITY_OVERIDE) = False Then
                GoTo ErrExit
            End If
        End If
        iUserID = SAFConnect.UserID
        sUserID = iUserID.ToString

        TableInfo = SAFConnect.Parent.TableInfos.ParamsObject(SAFType)

        'Get security object and category from table
        SecObject = SAFType
        ' An explicit SecCategory wins over the isDocument, isRegister, isReport and CanAdminister
        ' flags, which are tried in that order; a table with none of them gets no filter.
        If TableInfo.Exists("SecCategory") AndAlso TableInfo.ParamsValue("SecCategory") IsNot Nothing Then
            SecCategory = TableInfo.ParamsValue("SecCategory")

            If TableInfo.Exists("SecObject") AndAlso TableInfo.ParamsValue("SecObject") IsNot Nothing Then
                SecObject = TableInfo.ParamsValue("SecObject")

                If SecObject <> SAFType Then
                    DifSecObject = True
                    ' For example, SecObject "Project" gives IDCol "IDProject", while both
                    ' WRPerson and ERPerson map to the single column IDWRPerson.
                    If SecObject = "WRPerson" OrElse SecObject = "ERPerson" Then IDCol = "IDWRPerson" Else IDCol = "ID" & SecObject
                End If
            End If
        ElseIf TableInfo.ParamsValue("isDocument") Then
            SecCategory = "DOCUMENT"
        ElseIf TableInfo.ParamsValue("isRegister") Then
            SecCategory = "REGISTER"
        ElseIf TableInfo.ParamsValue("isReport") Then
            SecCategory = "REPORT"
        ElseIf TableInfo.ParamsValue("CanAdminister") Then
            SecCategory = "XTABLES"
        Else
            GoTo ErrExit
        End If

        ' The first query asks only for the row-level right (empty fieldname); single quotes are
        ' doubled so the names stay inside the N'...' literals, and the user ID is an integer so
        ' it needs no quoting.
        SQLStr = "select fcondition from safurights where idsafuser = " & sUserID & " and objectname = N'" & Replace(SecObject, "'", "''") & "' and " & _
                 "category = N'" & Replace(SecCategory, "'", "''") & "' and fieldname = '' and factive <> 0"

        FilterRs = SAFConnect.Parent.InitObject(SQLStr, , , , SAFRecordSetType.SORSETOPTION_OPTIONREADONLY)
        ' When the first query returns Nothing, the lookup is retried without the fieldname
        ' restriction.
        If FilterRs Is Nothing Then
            SQLStr = "select fcondition from safurights where idsafuser = " & sUserID & " and objectname = N'" & Replace(SecObject, "'", "''") & "' and " & _
                     "category = N'" & Replace(SecCategory, "'", "''") & "' and factive <> 0"

            FilterRs = SAFConnect.Parent.InitObject(SQLStr)
        End If

        If FilterRs Is Nothing Then
            GoTo ErrExit
        End If

        ' With no rights row, GetTableFilter stays empty and control falls through to ErrExit.
        If FilterRs.Count <> 0 Then
            ' Only the first returned row's condition is used.
            FCondition = Trim(FilterRs.Field("FCondition"))
            FilterRs = Nothing
            If FCondition = "" Then
                GoTo ErrExit
            Else
                'Make the #UID filter more robust
                FCondition = Replace(FCondition, "#UID", sUserID, , , CompareMethod.Text)
                ' ExclusiveFilter is only ever set True here, never reset, so a True passed in by
                ' the caller survives.
                If Left(Trim(FCondition), 5) = "EXCL " Or Left(Trim(FCondition), 5) = "EXCL(" Then ExclusiveFilter = True

                'Need to translate the Filter from WRPerson to IDWRPerson filter
                If DifSecObject Then
                    FCondition = Replace(FCondition, "#.", "", , , CompareMethod.Text)

                    ' The condition is run against the security object's own table and its IDs
                    ' collected; for example, IDs 4 and 9 give "IDWRPerson in(4,9)".
                    FilterRs = SAFConnect.Parent.InitObject(SecObject, , FCondition, "ID", SAFRecordSetType.SORSETOPTION_OPTIONREADONLY)
                    If FilterRs.Count > 0 Then
                        ' The array is sized from Count and filled while walking the rows until
                        ' EOF.
                        ReDim ArrTables(FilterRs.Count - 1)
                        While FilterRs.EOF = False
                            ArrTables(ArrIndex) = FilterRs.Field("id")
                            ArrIndex += 1
                            FilterRs.NextRec()
                        End While
                        ' ArrIndex is reset so the IDListOnly loop below fills its array from
                        ' zero.
                        ArrIndex = 0
                        sTableList = Join(ArrTables, ",")
                        FilterRs = Nothing
                    End If
                    ' No matching rows give in(NULL), which matches no row.
                    If sTableList = "" Then sTableList = "NULL"

                    FCondition = IDCol & " in(" & sTableList & ")"
                End If


                'Need to return just a list of IDs for the the table name specified
                If IDListOnly Then
                    sTableList = ""
                    ' Placeholders are dropped because the query runs directly on the table
                    ' itself.
                    FCondition = Replace(FCondition, "#.", "", , , CompareMethod.Text)

                    FilterRs = SAFConnect.Parent.InitObject(SAFType, , FCondition, "ID", SAFRecordSetType.SORSETOPTION_OPTIONREADONLY)
                    If FilterRs.Count > 0 Then
                        ReDim ArrTables(FilterRs.Count - 1)
                        While FilterRs.EOF = False
                            ArrTables(ArrIndex) = FilterRs.Field("id")
                            ArrIndex += 1
                            FilterRs.NextRec()
                        End While
                        sTableList = sTableList & "," & Join(ArrTables, ",")
                        FilterRs = Nothing
                    End If
                    ' Removes the comma added in front of the joined list, so "" & "," & "3,7"
                    ' becomes "3,7"; with no rows the list stays empty.
                    If Left(sTableList, 1) = "," Then sTableList = Mid(sTableList, 2)
                    FCondition = sTableList

                Else

                    'Need to replace the #. with the required alias name
                    If SubSelect Then
                        FCondition = Replace(FCondition, "#.", "", , , CompareMethod.Text)

                        FilterRs = SAFConnect.Parent.NewObject(SAFType)

                        TableInfo = SAFConnect.Parent.newISAFParams
                        ' ParseFields receives the condition as SelectQuery and, besides its
                        ' return value, writes From and Where back into this same params object,
                        ' which the next lines read.
                        TableInfo.ParamsValue("SelectQuery") = "<<<23>>>" & FCondition
                        TableInfo.ParamsValue("LeftJoin") = True
                        FCondition = FilterRs.Execute("ParseFields", TableInfo)
                        sFromList = TableInfo.ParamsValue("From")
                        sWhere = TableInfo.ParamsValue("Where")
                        FilterRs = Nothing
                        ' A blank result from ParseFields falls back to the Where read from the
                        ' params object.
                        FCondition = "SELECT A23.ID FROM " & sFromList & " WHERE " & If(Trim(FCondition) = "", sWhere, FCondition)

                    Else
                        If [Alias] = "" Then
                            FCondition = Replace(FCondition, "#.", "", , , CompareMethod.Text)
                        Else
                            ' For example, Alias "t" turns "#.Status = 1" into "t.Status = 1".
                            FCondition = Replace(FCondition, "#.", [Alias] & ".", , , CompareMethod.Text)
                        End If
                    End If

                End If

                GetTableFilter = FCondition
            End If
        End If

ErrExit:
        ' Every path but an error ends here. An empty filter with the exclusive flag becomes "0",
        ' which means no rows apply.
        If GetTableFilter = "" Then
            If ExclusiveFilter Then GetTableFilter = "0"
        End If
        Exit Function
ErrDeny:
        ' An error gives "0" too, so a failed lookup or query never drops the user's filter.
        GetTableFilter = "0"
    End Function

End Module
