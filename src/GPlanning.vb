' Reads and writes a planning text file with one entry per line. Each line is a space-separated
' list of KEY=VALUE pairs: MODEL, DIR, and CD, where CD holds semicolon-separated cash desk codes.
' Init resolves the file path and has to be called before Read or Add. Read rebuilds PlanningLines
' from scratch and passes each line to DecodePlanningLine, which adds a GPlanningLine only when
' every pair on the line decodes. Add formats one GPlanningLine in the same syntax and either
' appends it or overwrites the file. Failures are reported through GTI.Error.Init with an ELabel
' code, and the method returns False.
Option Strict Off
Option Explicit On
<System.Runtime.InteropServices.ProgId("GPlanning_NET.GPlanning")> Public Class GPlanning

	Private Enum ELabel
		EFileError
		EInvalidLine
	End Enum
	
	Private Const KeyModel As String = "MODEL"
	Private Const KeyDir As String = "DIR"
	Private Const KeyCashDesks As String = "CD"
	
	Private strFileName As String

	Public PlanningLines As GCollectionGPlanningLine
	
	''' <summary>
	''' A name with no backslash is placed in the local planning folder. For example, "p.txt"
	''' becomes GLocalPath\Transmission\Planning\p.txt, while any name that contains "\" is used as
	''' given.
	''' </summary>
	Public Sub Init(ByVal FileName As String)
		strFileName = FileName
		If InStr(strFileName, "\") = 0 Then
			strFileName = UpgradeSupport.GBasicGBGlobal_definst.GB.GLocalPath & "\Transmission\Planning\" & strFileName
		End If
	End Sub
	
	''' <summary>
	''' Read stops at the first line that fails to decode and reports EInvalidLine with that line
	''' and the path. PlanningLines then keeps the lines decoded before it. An exception while
	''' opening or reading reports EFileError instead.
	''' </summary>
	Public Function Read() As Boolean
		PlanningLines = New GCollectionGPlanningLine
		
		Try
			Dim sr As New System.IO.StreamReader(strFileName)
			Dim line As String
			While Not sr.EndOfStream
				line = sr.ReadLine
				If Not DecodePlanningLine(line) Then
					sr.Close()
					GTI.Error.Init(MMessage, 9, ELabel.EInvalidLine, GBasic.GDeclaration.EErrorLevel.ENoError, "GPlanning", "Read", line & " - " & strFileName, "", 0, "")
					Read = False
					Exit Function
				End If
			End While
			sr.Close()

			Read = True
		Catch ex As Exception
			GTI.Error.Init(MMessage, 9, ELabel.EFileError, GBasic.GDeclaration.EErrorLevel.ENoError, "GPlanning", "Read", strFileName, Err.Description, Err.Number, "")
			Read = False
		End Try
	End Function
	
	''' <summary>
	''' Blank lines and lines starting with ";" count as success and add nothing. Any other line
	''' returns True only after all its pairs match a known key. A token without "=", an unknown
	''' key, or an exception reached through On Error leaves the result False, and the line is not
	''' added. The line is uppercased first, so keys match in any case and stored values come out
	''' uppercase.
	''' </summary>
	Private Function DecodePlanningLine(ByVal strLine As String) As Boolean
		Dim i As Integer
		Dim Value As String
		Dim Key As String
		Dim hLine As GPlanningLine
		hLine = New GPlanningLine
		
		On Error GoTo L_ErrorNoError
		
		strLine = UCase(strLine)
		strLine = Trim(strLine)
		If strLine = "" Or Left(strLine, 1) = ";" Then
			DecodePlanningLine = True
			Exit Function
		End If
' Each pass splits off the first space-delimited token. For example, "MODEL=A DIR=2 CD=1;2" gives
' the token "MODEL=A" and leaves "DIR=2 CD=1;2" for the next pass.
L_nextKeyValue: 
		i = InStr(strLine, " ")
		If i = 0 Then
			i = Len(strLine) + 1
		End If
		Value = Left(strLine, i - 1)
		strLine = Trim(Mid(strLine, i + 1))
		
		' For "MODEL=A", i is 6, so Key becomes "MODEL" and Value becomes "A". A repeated MODEL or
		' DIR overwrites the earlier value, while a repeated CD adds more desks.
		i = InStr(Value, "=")
		If i = 0 Then Exit Function
		Key = Left(Value, i - 1)
		Value = Mid(Value, i + 1)
		
		If Key = KeyModel Then
			hLine.strModel = Value
		ElseIf Key = KeyDir Then 
			' A non-numeric DIR makes CShort throw. On Error then jumps to the end label, and the
			' function returns False.
			hLine.nDir = CShort(Value)
		ElseIf Key = KeyCashDesks Then 
			ExtractCashDesks(Value, hLine.CashDesks)
		Else
			Exit Function
		End If
		
		If strLine <> "" Then GoTo L_nextKeyValue
		
		PlanningLines.Add(hLine, Nothing, Nothing, Nothing)
		
		DecodePlanningLine = True
L_ErrorNoError: 
		
	End Function
	
	''' <summary>
	''' Splits on ";" and skips empty items. For example, "1;;2" adds "1" and "2".
	''' </summary>
	Private Sub ExtractCashDesks(ByVal strList As String, ByVal CDList As GBasic.GCollectionString)
		Dim l As Short
		Dim CDItem As GBasic.GBString
		
		While strList <> ""
			l = InStr(strList, ";")
			If l = 0 Then
				l = Len(strList) + 1
			End If
			CDItem = New GBasic.GBString
			CDItem.Value = Left(strList, l - 1)
			strList = Mid(strList, l + 1)
			If CDItem.Value <> "" Then
				CDList.Add(CDItem.Value, Nothing, Nothing, Nothing)
			End If
		End While
	End Sub
	
	''' <summary>
	''' Builds a line such as "MODEL=A DIR=2 CD=1;2" and leaves out the CD pair when there are no
	''' cash desks. When bReset is True the file is overwritten; when it is False the line is
	''' appended. The file is written as UTF-16 (Encoding.Unicode).
	''' </summary>
	Public Function Add(ByVal PlanningLine As GPlanningLine, ByVal bReset As Boolean) As Boolean
		Dim strOutLine As String
		Dim strAux As String = String.Empty
		Dim i As Integer
		strOutLine = "MODEL=" & PlanningLine.strModel & " DIR=" & CStr(PlanningLine.nDir)
		If Not PlanningLine.CashDesks Is Nothing Then
			For i = 1 To PlanningLine.CashDesks.Count
				If strAux <> "" Then
					strAux = strAux & ";"
				End If
				strAux = strAux & PlanningLine.CashDesks.Item(i)
			Next 
		End If
		If strAux <> "" Then
			strOutLine = strOutLine & " CD=" & strAux
		End If

		Try
			Dim sw As New System.IO.StreamWriter(strFileName, Not bReset, System.Text.Encoding.Unicode)
			sw.WriteLine(strOutLine)
			sw.Flush()
			sw.Close()
			Add = True
		Catch ex As Exception
			GTI.Error.Init(MMessage, 9, ELabel.EFileError, GBasic.GDeclaration.EErrorLevel.ENoError, "GPlanning", "Add", strFileName, Err.Description, Err.Number, "")
			Add = False
		End Try
	End Function
	
End Class
