' Validates and normalizes BIC codes, reads and writes values in nested ISAFParams trees by key
' path, converts strings to and from raw bytes, and looks up per-type flags. Path lookups go down
' one key at a time, and an item that is itself an ISAFParams becomes the next level. The empty
' key "" holds a node's own value. isDocument, isReport and isRegister all read their flag from
' the connection's TableInfos through ParamsValue.
Option Compare Text
Option Strict Off
Option Explicit On
Imports SAFTypeLib

Partial Public Module SAFServFunctions

	
	Public Enum ReadMode
		sBinary
		sString
	End Enum
	
	
	''' <summary>
	''' Trims, removes spaces and upper-cases the code. BIC is overwritten only when the check
	''' passes, so " abcd ef gh " becomes "ABCDEFGH" and returns True.
	''' </summary>
	Function CheckBIC(ByRef BIC As String) As Boolean
		Dim lBIC As String
		Dim lChar As String
		Dim i As Integer
		
		lBIC = ""
		lChar = ""
		CheckBIC = False
		
		lBIC = Trim(BIC)
		lBIC = Replace(lBIC, " ", "")
		lBIC = UCase(lBIC)
		
		If Len(lBIC) = 8 Or Len(lBIC) = 11 Then
			For i = 1 To 6
				lChar = Mid(lBIC, i, 1)
				
				'Primeros 6 caracteres deben ser letras.
				If AscW(lChar) < 65 OrElse AscW(lChar) > 90 Then GoTo InvalidBIC
			Next i
			
			'Posición 7 puede ser pais o código de institución
			lChar = Mid(lBIC, 7, 1)
			' Position 7 takes a letter or a digit from 2 to 9 (codes 50–57), so 0 and 1 are
			' rejected.
			If (AscW(lChar) < 65 OrElse AscW(lChar) > 90) AndAlso (AscW(lChar) < 50 OrElse AscW(lChar) > 57) Then GoTo InvalidBIC
			
			'Posición 8 de una letra distinta a O o que va asociada a conexión. Si numérica BIC es distinto al interno
			lChar = Mid(lBIC, 8, 1)
			' Position 8 takes any digit or any letter except O.
			If (AscW(lChar) < 65 OrElse AscW(lChar) > 90 OrElse lChar = "O") AndAlso (AscW(lChar) < 48 OrElse AscW(lChar) > 57) Then GoTo InvalidBIC
			
			If Len(lBIC) = 11 Then
				For i = 9 To 11
					lChar = Mid(lBIC, i, 1)
					
					'Los 3 últimos caracteres deben ser alfanumericos.
					If (AscW(lChar) < 65 OrElse AscW(lChar) > 90) AndAlso (AscW(lChar) < 48 OrElse AscW(lChar) > 57) Then GoTo InvalidBIC
				Next i
			End If
			
			CheckBIC = True
			BIC = lBIC
		End If
' A wrong length or any failed character ends here, keeping the False set before the checks.
InvalidBIC: 
	End Function
	
	''' <summary>
	''' The getter returns String.Empty when a level is Nothing. It returns the raw item as soon as
	''' a key yields something that is not an ISAFParams, so a path can stop early at a leaf. A full
	''' path returns the final node's "" entry.
	''' </summary>
	Public Property ParamsValue(ByVal param As ISAFParams, ParamArray ByVal keys() As String) As Object
		Get
			Dim ISAFPa As ISAFParams = param
			Dim ISAFParamData As ISAFParams = Nothing
			Dim i As Integer
			
			For i = 0 To keys.Length - 1
				If ISAFPa Is Nothing Then Return String.Empty
				ISAFParamData = TryCast(ISAFPa.Item(keys(i)), ISAFParams)
				If ISAFParamData Is Nothing Then Return ISAFPa.Item(keys(i))
				ISAFPa = ISAFParamData
			Next
			
			If ISAFPa.Item("") Is Nothing AndAlso ISAFPa.Count > 0 Then Return Nothing
			
			Return ISAFPa.Item("")
		End Get
		Set(ByVal Value As Object)
			Dim ISAFPa As ISAFParams = param
			Dim i As Integer
			
			' The setter does not check for Nothing, so each key must already lead to a node.
			For i = 0 To keys.Length - 1
				ISAFPa = ISAFPa.Item(keys(i))
				If (i < keys.Length - 1 AndAlso ISAFPa.Item("") Is Nothing) Then ISAFPa.Item("") = ISAFPa 'always leave last entry
			Next
			
			' Strings and arrays are assigned through let_Item, and other values through the Item
			' setter.
			If (TypeOf Value Is String OrElse TypeOf Value Is Array) Then
				ISAFPa.let_Item("", Value)
			Else
				ISAFPa.Item("") = Value
			End If
		End Set
	End Property
	
	''' <summary>
	''' Returns Nothing if any step is missing or is a plain value. With no keys it returns param
	''' itself.
	''' </summary>
	Public ReadOnly Property ParamsObject(ByVal param As ISAFParams, ParamArray ByVal keys() As String) As ISAFParams
		Get
			Dim lPa As ISAFParams = param
			Dim ISAFParamData As ISAFParams = Nothing
			Dim i As Integer
			
			For i = 0 To keys.Length - 1
				If IsNothing(lPa) Then Return Nothing
				ISAFParamData = TryCast(lPa.Item(keys(i)), ISAFParams)
				If IsNothing(ISAFParamData) Then Return Nothing
				lPa = ISAFParamData
			Next
			
			ParamsObject = lPa
		End Get
	End Property
	
	''' <summary>
	''' Walks the path like ParamsObject and returns the entry count of the node it ends on.
	''' </summary>
	Function ParamsCount(ByVal param As ISAFParams, ParamArray ByVal keys() As String) As Integer
		Dim lPa As ISAFParams = param
		Dim i As Integer
		
		For i = 0 To keys.Length - 1
			If IsNothing(lPa) Then Return 0
			lPa = TryCast(lPa.Item(keys(i)), ISAFParams)
		Next
		' A missing entry or a plain value at the end of the path counts 0.
		If IsNothing(lPa) Then Return 0
		
		ParamsCount = lPa.Count
	End Function
	
	''' <summary>
	''' Copies the UTF-16 code units as they are, two bytes per character, so "ab" gives 4 bytes.
	''' </summary>
	Public Function GetBytes(ByVal str As String) As Byte()
		Dim result(str.Length * 2 - 1) As Byte
		System.Buffer.BlockCopy(str.ToCharArray(), 0, result, 0, result.Length)
		GetBytes = result
	End Function
	
	Public Function GetString(ByVal bytes() As Byte) As String
		' The inverse of GetBytes for arrays of even length.
		Dim chars(bytes.Length \ 2 - 1) As Char
		System.Buffer.BlockCopy(bytes, 0, chars, 0, bytes.Length)
		GetString = New String(chars)
	End Function
	
	''' <summary>
	''' The type comes from ISAFOB when one is given, otherwise from SAFType. An error in the lookup
	''' or in CBool leaves the default False.
	''' </summary>
	Public Function isDocument(ByVal SAFConn As ISAFConnect, Optional ByVal ISAFOB As ISAFObject = Nothing, Optional ByVal SAFType As String = "") As Boolean
		On Error Resume Next
		
		Dim lSAFT As String = ""
		If (Not ISAFOB Is Nothing) Then
			lSAFT = ISAFOB.SAFType
		Else
			lSAFT = SAFType
		End If
		
		If lSAFT = "" Then
			Return False
		End If
		
		Return CBool(ParamsValue(SAFConn.Parent.TableInfos, lSAFT, "isDocument"))
	End Function
	
	''' <summary>
	''' Works like isDocument but reads the "isReport" flag.
	''' </summary>
	Public Function isReport(ByVal SAFConn As ISAFConnect, Optional ByVal ISAFOB As ISAFObject = Nothing, Optional ByVal SAFType As String = "") As Boolean
		On Error Resume Next
		
		Dim lSAFT As String = ""
		If (Not ISAFOB Is Nothing) Then
			lSAFT = ISAFOB.SAFType
		Else
			lSAFT = SAFType
		End If
		
		If lSAFT = "" Then
			Return False
		End If
		
		Return CBool(ParamsValue(SAFConn.Parent.TableInfos, lSAFT, "isReport"))
	End Function
	
	''' <summary>
	''' Works like isDocument but reads the "isRegister" flag.
	''' </summary>
	Public Function isRegister(ByVal SAFConn As ISAFConnect, Optional ByVal ISAFOB As ISAFObject = Nothing, Optional ByVal SAFType As String = "") As Boolean
		On Error Resume Next
		Dim lSAFT As String = ""
		If (Not ISAFOB Is Nothing) Then
			lSAFT = ISAFOB.SAFType
		Else
			lSAFT = SAFType
		End If
		If lSAFT = "" Then
			Return False
		End If
		Return CBool(ParamsValue(SAFConn.Parent.TableInfos, lSAFT, "isRegister"))
	End Function
End Module
