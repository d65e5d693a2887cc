' Sorts arrays in place and checks a record for duplicate key values in its database table, plus
' Min and Max helpers for two values. ArraySort is an iterative quicksort over a one-dimensional
' array or over the rows of a two-dimensional one. CheckUniqueFields builds a single query for any
' other row sharing the record's Code, DXCode or SAFIndex and turns the first clash into a
' translated message. Option Compare Text makes the string comparisons below case-insensitive:
' sort order, InStr, and the equality checks that decide which field clashed.
Option Compare Text

Imports Mellaria.SAF.ServObjHistory

Partial Public Module SAFServFunctions
''' <summary>
''' Sorts ascending in place and leaves non-arrays unchanged. A two-dimensional array is ordered by
''' its first column, and each swap moves whole rows.
''' </summary>
<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
Public Sub ArraySort(ByRef pArray As Object)

    Dim lngMin As Integer
    Dim lngMax As Integer
    ' Pending ranges sit in two parallel stacks, with starts in lngStack and ends in lngStackLast.
    ' Only the larger half of each split is pushed, so the depth stays near log2 of the length.
    Dim lngStack(0 To 64) As Integer
    Dim lngFirst As Integer
    Dim lngLast As Integer
    Dim lngMid As Integer
    Dim lngI As Integer
    
    Dim varMid As Object
    
    Dim blnTwoDimension As Boolean
    Dim lngFieldNumber As Integer
    Dim lngFieldLowerBound As Integer
    Dim varTemp() As Object
    
    Dim lngFieldUpperBound As Integer
    
    Dim lngStackLast(0 To 64) As Integer
    
    If Not IsArray(pArray) Then
        Exit Sub
    End If
    
    ' Errors are ignored while the rank is read, so anything that isn't clearly two-dimensional
    ' takes the one-dimensional path.
    On Error Resume Next
    
        'Check       whether it is a 2-dimensional array or not
        If pArray.Rank = 2 Then
            lngFieldUpperBound = pArray.GetUpperBound(1)
            blnTwoDimension = True
            lngFieldLowerBound = pArray.GetLowerBound(1)
            ' Holds one row during swaps and is indexed by field number up to the upper bound.
            ReDim varTemp(lngFieldUpperBound)
        End If
    
    On Error GoTo 0
    
    'sort is done with the help of the lngStack.
    'We start with the entire array in the lngStack.
    'Loop terminates when the lngStack went empty.
    
    'initialize lngStack:
    lngStack(0) = LBound(pArray, 1)
    lngStackLast(0) = UBound(pArray, 1)
    lngI = 0
    
    ' lngI is the top slot; each pass pops a range, and -1 means none are left.
    Do While lngI >= 0
        lngMin = lngStack(lngI)
        lngMax = lngStackLast(lngI)
        
        Do While lngMin < lngMax
            ' The middle index avoids adding lngMin and lngMax directly. With lngMin 4 and lngMax
            ' 9 it is 4 + 5 \ 2 = 6. That element is then swapped to lngMin and used as the pivot.
            lngMid = lngMin + ((lngMax - lngMin) \ 2)
            If blnTwoDimension Then
                For lngFieldNumber = lngFieldLowerBound To lngFieldUpperBound
                    varTemp(lngFieldNumber) = pArray(lngMin, lngFieldNumber)
                Next lngFieldNumber
                
                For lngFieldNumber = lngFieldLowerBound To lngFieldUpperBound
                    pArray(lngMin, lngFieldNumber) = pArray(lngMid, lngFieldNumber)
                Next lngFieldNumber
                For lngFieldNumber = lngFieldLowerBound To lngFieldUpperBound
                    pArray(lngMid, lngFieldNumber) = varTemp(lngFieldNumber)
                Next lngFieldNumber
            Else
                'One-dimension array
                varMid = pArray(lngMin)
                pArray(lngMin) = pArray(lngMid)
                pArray(lngMid) = varMid
            End If
            
            'echange the two useful rows (the first and the mid values)
            
            'place the pivot on the right place in the array
            lngFirst = lngMin + 1
            lngLast = lngMax
            
            ' Partition: lngFirst stops at the first item not below the pivot and lngLast at the
            ' first not above it. The two are swapped until the indexes meet.
            Do
                If blnTwoDimension Then
                    Do While lngFirst < lngLast
                        ' Only the first column decides order; the rest of the row just travels
                        ' with it.
                        If pArray(lngMin, lngFieldLowerBound) <= pArray(lngFirst, lngFieldLowerBound) Then
                            Exit Do
                        End If
                        lngFirst = lngFirst + 1
                    Loop
                    
                    Do While lngLast >= lngFirst
                        If pArray(lngLast, lngFieldLowerBound) <= pArray(lngMin, lngFieldLowerBound) Then
                            Exit Do
                        End If
                        lngLast = lngLast - 1
                    Loop
                    
                    If lngFirst >= lngLast Then
                        Exit Do
                    End If
                    
                    For lngFieldNumber = lngFieldLowerBound To lngFieldUpperBound
                        varTemp(lngFieldNumber) = pArray(lngFirst, lngFieldNumber)
                    Next lngFieldNumber
                    
                    For lngFieldNumber = lngFieldLowerBound To lngFieldUpperBound
                        pArray(lngFirst, lngFieldNumber) = pArray(lngLast, lngFieldNumber)
                    Next lngFieldNumber
                    For lngFieldNumber = lngFieldLowerBound To lngFieldUpperBound
                        pArray(lngLast, lngFieldNumber) = varTemp(lngFieldNumber)
                    Next lngFieldNumber
                Else
                    'One-dimension array
                    Do While lngFirst < lngLast
                        If pArray(lngMin) <= pArray(lngFirst) Then
                            Exit Do
                        End If
                        lngFirst = lngFirst + 1
                    Loop
                    
                    Do While lngLast >= lngFirst
                        If pArray(lngLast) <= pArray(lngMin) Then
                            Exit Do
                        End If
                        lngLast = lngLast - 1
                    Loop
                    
                    If lngFirst >= lngLast Then
                        Exit Do
                    End If
                    
                    varMid = pArray(lngFirst)
                    pArray(lngFirst) = pArray(lngLast)
                    pArray(lngLast) = varMid
                End If
                
                ' Both indexes step past the pair just swapped so the scan does not compare them
                ' again.
                lngLast = lngLast - 1
                lngFirst = lngFirst + 1
            Loop
            ' lngLast now marks the last slot holding a value not above the pivot, so swapping the
            ' pivot there leaves smaller values on its left and larger ones on its right. For
            ' [1,3,2] with pivot 1, lngLast falls to 0 and the pivot stays put.
            If blnTwoDimension Then
                For lngFieldNumber = lngFieldLowerBound To lngFieldUpperBound
                    varTemp(lngFieldNumber) = pArray(lngMin, lngFieldNumber)
                Next lngFieldNumber
                
                For lngFieldNumber = lngFieldLowerBound To lngFieldUpperBound
                    pArray(lngMin, lngFieldNumber) = pArray(lngLast, lngFieldNumber)
                Next lngFieldNumber
                For lngFieldNumber = lngFieldLowerBound To lngFieldUpperBound
                    pArray(lngLast, lngFieldNumber) = varTemp(lngFieldNumber)
                Next lngFieldNumber
            Else
                varMid = pArray(lngMin)
                pArray(lngMin) = pArray(lngLast)
                pArray(lngLast) = varMid
            End If
        
            lngMid = lngLast
            'look, which part is bigger
            If lngMid - lngMin <= lngMax - lngMid Then
                'left side is smaller, it is handled in the next circle
                If lngMid + 1 < lngMax Then
                    lngStack(lngI) = lngMid + 1
                    lngStackLast(lngI) = lngMax
                    lngI = lngI + 1
                End If
                    
                lngMax = lngMid - 1
            Else
                'right side is smaller, it is handled in the next circle
                If lngMid - 1 > lngMin Then
                    lngStack(lngI) = lngMin
                    lngStackLast(lngI) = lngMid - 1
                    lngI = lngI + 1
                End If
                lngMin = lngMid + 1
            End If
        Loop

        ' The current range is finished, so the next pushed range is popped.
        lngI = lngI - 1
    Loop
End Sub

''' <summary>
''' Returns a translated "must be unique" message for the first clashing field, or the error text if
''' the query fails. Nothing is assigned when there is no record, it is at EOF or BOF, or no clash
''' is found.
''' </summary>
<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.PortabilityRules", "VB1006:AvoidVBSpecificLoopStructure")> _
<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.PortabilityRules", "VB1009:AvoidOnErrorGoToStatement")> _
Public Function CheckUniqueFields(ByRef RegOBJ As SAFTypeLib.ISAFObject) _
As String
    Dim OBJ As SAFTypeLib.ISAFObject
    Dim SQLWhere As String
    Dim SQLCampos As String
    
    SQLWhere = ""
    SQLCampos = ""
    
    If RegOBJ Is Nothing Then
        Exit Function
    End If
    
    If RegOBJ.EOF Or RegOBJ.BOF Then
        Exit Function
    End If
    
    With RegOBJ
        
        ' While DXCode and SAFIndex are read, errors don't raise. Each field is added to the query
        ' only when its value is non-blank.
        On Error Resume Next
        
        'Only if DXCode is not empty
        If .Fields.Item("DXCode").Name = "" Then
        ElseIf CStr(.Field("DXCode")) <> "" Then
        
            SQLCampos = SQLCampos & ", DXCode"
            
            SQLWhere = SQLWhere & " OR DXCode=N'" & Replace(CStr(.Field("DXCode")), "'", "''") & "'"
            
        End If
        
        If .Fields.Exists("SAFIndex") Then
            
            If .Fields.Item("SAFIndex").Name = "" Then
            ElseIf CStr(.Field("SAFIndex")) <> "" Then
                
                SQLCampos = SQLCampos & ", SAFIndex"
                
                SQLWhere = SQLWhere & " OR SAFIndex=N'" & Replace(CStr(.Field("SAFIndex")), "'", "''") & "'"
            
            End If
        End If
        
        On Error GoTo ErrField

        ' Example: Code A'B, DXCode D1, a record that isn't new with ID 7, and table T give
        ' "SELECT Code, DXCode FROM T WHERE (Code = N'A''B' OR DXCode=N'D1') AND ID <> 7". New
        ' records skip the ID filter because they have no stored row to exclude.
        OBJ = RegOBJ.SAFConnect.Parent.InitObject( _
            "SELECT Code" & SQLCampos & " FROM " & _
            CStr(.Attributes(SAFIndexTable)) & _
            " WHERE (Code = N'" & Replace(CStr(.Field("Code")), "'", "''") & "'" & SQLWhere & _
            If(CBool(.Attributes(SAFNew)), ")", ") AND ID <> " & CStr(.Field("ID"))))
        
        ' Only the first returned row is checked. A Code match is reported before DXCode, and
        ' DXCode before SAFIndex.
        If OBJ.EOF Then
        ElseIf CStr(OBJ.Field("Code")) = CStr(.Field("Code")) Then
            CheckUniqueFields = .SAFConnect.Parent.Translate("Code", SAFCode) & " (" & _
            CStr(.Field("Code")) & ") - " & _
            .SAFConnect.Parent.Translate("Err_MustBeUnique", SAFCode)
        ElseIf InStr(SQLCampos, "DXCode") > 0 AndAlso CStr(OBJ.Field("DXCode")) = CStr(.Field("DXCode")) Then
            CheckUniqueFields = .SAFConnect.Parent.Translate("DXCode", SAFCode) & " (" & _
            CStr(.Field("DXCode")) & ") - " & _
            .SAFConnect.Parent.Translate("Err_MustBeUnique", SAFCode)
        ElseIf CStr(OBJ.Field("SAFIndex")) = CStr(.Field("SAFIndex")) Then
            CheckUniqueFields = .SAFConnect.Parent.Translate("SAFIndex", SAFCode) & " (" & _
            CStr(.Field("SAFIndex")) & ") - " & _
            .SAFConnect.Parent.Translate("Err_MustBeUnique", SAFCode)
        End If
    End With
    Exit Function
    
' Any error after On Error GoTo ErrField returns its description, so a failed check never passes.
ErrField:
    CheckUniqueFields = Err.Description
    
End Function

Public Function Min(ByVal VAL1 As Object, _
ByVal VAL2 As Object) _
As Object
    ' Returns the smaller value as passed, not converted. Two numbers compare as Decimal and two
    ' dates as dates. Ties return VAL2. Any other pair returns Nothing. For example, Min("10", 9)
    ' returns 9.
    Dim VALOR As Object
    
    VALOR = Nothing
     
    ' The numeric test comes first, so numeric strings compare by value rather than as dates.
    If IsNumeric(VAL1) And IsNumeric(VAL2) Then
        If CDec(VAL1) < CDec(VAL2) Then
            VALOR = VAL1
        Else
            VALOR = VAL2
        End If
    ElseIf IsDate(VAL1) And IsDate(VAL2) Then
        If CDate(VAL1) < CDate(VAL2) Then
            VALOR = VAL1
        Else
            VALOR = VAL2
        End If
    End If
    
    Min = VALOR
End Function

Public Function Max(ByVal VAL1 As Object, _
ByVal VAL2 As Object) _
As Object
    Dim VALOR As Object
    
    VALOR = Nothing
    
    ' Mirrors Min: the larger value is returned unchanged, ties give VAL2, and pairs that are
    ' neither both numeric nor both dates give Nothing. For example, Max("10", 9) returns "10".
    If IsNumeric(VAL1) And IsNumeric(VAL2) Then
        If CDec(VAL1) > CDec(VAL2) Then
            VALOR = VAL1
        Else
            VALOR = VAL2
        End If
    ElseIf IsDate(VAL1) And IsDate(VAL2) Then
        If CDate(VAL1) > CDate(VAL2) Then
            VALOR = VAL1
        Else
            VALOR = VAL2
        End If
    End If
    
    Max = VALOR
    
End Function

End Module
