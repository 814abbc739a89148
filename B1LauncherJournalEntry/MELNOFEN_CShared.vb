' Static helpers that share no state: they recognise and build the fixed 1899-12-30 zero date,
' parse day/month/year text, write and read whole files as ASCII, build a local timestamp, find
' the running assembly's name and folder, split a path into its parts, and pick the next free
' numbered name among sibling names. ModuleB1 calls splitFileName to reduce search results to bare
' file names. It also calls getAssemblySimpleName to name its single-instance mutex.
Imports System.IO
Public Class MELNOFEN_CShared

	''' <summary>
	''' The comparison includes the time of day, so the zero date with any time part set returns
	''' False.
	''' </summary>
	Public Shared Function isB1InitDate(ByVal dt As System.DateTime) As Boolean

		Dim d1 As New System.DateTime(1899, 12, 30)

		Return (System.DateTime.Compare(d1, dt) = 0)
	End Function

	Public Shared Function B1InitDate() As System.DateTime

		Return (New System.DateTime(1899, 12, 30))
	End Function

	''' <summary>
	''' Expects "d/m/y h:m:s" with an optional ".fraction", where a single space separates date from
	''' time. Each piece is converted to Integer implicitly: a missing time part raises
	''' IndexOutOfRangeException and a non-numeric piece raises InvalidCastException. The fraction
	''' is read as a whole number of milliseconds, so ".250" gives 250 ms but ".5" gives 5 ms, and a
	''' value above 999 makes the DateTime constructor throw.
	''' </summary>
	Public Shared Function getDateTimeFromStringDMYHMS(ByVal dt As String) As System.DateTime

		Dim dtArray() As String = dt.Split(" ")

		Dim dPart As String = dtArray(0)
		Dim tPart As String = dtArray(1)

		dtArray = dPart.Split("/")
		Dim d As Integer = dtArray(0)
		Dim m As Integer = dtArray(1)
		Dim y As Integer = dtArray(2)

		dtArray = tPart.Split(":")
		Dim hh As Integer = dtArray(0)
		Dim mm As Integer = dtArray(1)
		dtArray = dtArray(2).Split(".")
		Dim ss As Integer = dtArray(0)
		Dim ms As Integer

		If dtArray.Length > 1 Then
			ms = dtArray(1)
		End If

		getDateTimeFromStringDMYHMS = New System.DateTime(y, m, d, hh, mm, ss, ms)

	End Function

	''' <summary>
	''' Only the text before the first space is used, so any time part is ignored and the result
	''' falls at midnight.
	''' </summary>
	Public Shared Function getDateFromStringDMY(ByVal dt As String) As System.DateTime

		Dim dtArray() As String = dt.Split(" ")

		Dim dPart As String = dtArray(0)

		dtArray = dPart.Split("/")
		Dim d As Integer = dtArray(0)
		Dim m As Integer = dtArray(1)
		Dim y As Integer = dtArray(2)


		getDateFromStringDMY = New System.DateTime(y, m, d)

	End Function

	''' <summary>
	''' Writes record plus CRLF as one ASCII line, with non-ASCII characters stored as '?'.
	''' FileMode.Append adds the line to the end and FileMode.Create replaces the file. Any failure
	''' is rethrown as a plain Exception that carries only the message.
	''' </summary>
	Public Shared Function Str2AsciiFileEx( _
	ByVal filename As String, _
	ByRef record As String, _
	ByVal mode As IO.FileMode) As Boolean

		Dim _binaryArray As Byte()
		Dim enc As System.Text.Encoding

		enc = System.Text.Encoding.ASCII

		Try
			'Charater array for the string to write into file
			_binaryArray = enc.GetBytes(record & vbCrLf)

			Using fsWrite As IO.FileStream = New IO.FileStream( _
				filename, _
				mode, _
				IO.FileAccess.Write)

			Dim sw As IO.BinaryWriter = New IO.BinaryWriter(fsWrite)

			'Write string to file
			sw.Write(_binaryArray, 0, _binaryArray.Length)
			_binaryArray = Nothing
			sw.Close()
			fsWrite.Close()
			End Using
			GC.Collect()
			Return True

		Catch e1 As Exception

			GC.Collect()
			Throw New Exception(e1.Message)

		End Try

	End Function

	''' <summary>
	''' Decodes the whole file as ASCII, so bytes above 127 become '?'. An empty file gives ""
	''' because GetUpperBound(0) of an empty array is -1. The MELNOFEN_MShared variant returns False
	''' instead of throwing.
	''' </summary>
	Public Shared Function asciiFile2Str( _
	ByVal filename As String, _
	ByRef record As String) As Boolean

		Dim _binaryArray As Byte()

		Try
			Using fsRead As IO.FileStream = New IO.FileStream( _
				filename, _
				IO.FileMode.Open, _
				IO.FileAccess.Read)

			Dim reader As IO.BinaryReader = New IO.BinaryReader(fsRead)

			_binaryArray = reader.ReadBytes(fsRead.Length)
			reader.Close()
			fsRead.Close()
			End Using

			Dim encString As New System.Text.ASCIIEncoding
			record = encString.GetString(_binaryArray, 0, _binaryArray.GetUpperBound(0) + 1)

			_binaryArray = Nothing

			GC.Collect()

			Return (True)
		Catch e1 As Exception

			GC.Collect()
			Throw New Exception(e1.Message)

		End Try

	End Function

	''' <summary>
	''' Produces "yyyy/MM/dd HH:mm:ss.fff" using Right for padding. Hour 7 gives Right("007", 2) =
	''' "07" and 42 ms gives Right("00042", 3) = "042". The year is not padded.
	''' </summary>
	Public Shared Function getTimestamp() As String
		Dim calendar As System.Globalization.Calendar = _
			System.Globalization.CultureInfo.InvariantCulture.Calendar
		' The clock is read once, so date and time belong to the same moment.
		Dim today As DateTime = DateTime.Now
		Dim dtString, diString As String

		dtString = calendar.GetYear(today) & "/" & _
			Right("00" & calendar.GetMonth(today), 2) & "/" & _
			Right("00" & calendar.GetDayOfMonth(today), 2)
		diString = Right("00" & calendar.GetHour(today), 2) & ":" & _
			Right("00" & calendar.GetMinute(today), 2) & ":" & _
			Right("00" & calendar.GetSecond(today), 2) & "." & _
			Right("000" & calendar.GetMilliseconds(today), 3)

		Return dtString & " " & diString

	End Function

	Public Shared Function getAssemblyName() As String
		Return _
		System.IO.Path.GetFileName( _
		System.Reflection.Assembly.GetExecutingAssembly.Location _
		)
	End Function

	Public Shared Function getAssemblyPath() As String
		Return _
		System.IO.Path.GetDirectoryName( _
		System.Reflection.Assembly.GetExecutingAssembly.Location _
		) & System.IO.Path.DirectorySeparatorChar
	End Function

	''' <summary>
	''' Outputs are cleared first, so Nothing or blank input leaves all four empty. Example:
	''' "C:\dir\name.txt" gives drive "C", path "\dir\" (without the drive), filename "name" and
	''' extention "txt" with no dot.
	''' </summary>
	Public Shared Sub splitFileName(ByVal fullFilename As String,
								   Optional ByRef drive As String = "",
								   Optional ByRef path As String = "",
								   Optional ByRef filename As String = "",
								   Optional ByRef extention As String = "")

		Dim pos As Integer

		drive = ""
		path = ""
		filename = ""
		extention = ""

		If Not fullFilename Is Nothing Then
			fullFilename = fullFilename.Trim
			If Not fullFilename.Equals("") Then
				' Gestione "DRIVE"
				If fullFilename.Length > 1 Then
					If fullFilename.Substring(1, 1).Equals(":") Then
						drive = fullFilename.Substring(0, 1)
						'"C:\Nome.estensione"
						'    ^-- 3
						'(3 - 1) = 2 tagliando il carattere ":" (a pos # 2)
						fullFilename = fullFilename.Substring(2)
					End If
				End If

				' Searching the reversed text makes the first "." and separator found the last
				' ones of the original, so "a.b.txt" gives name "a.b" and extension "txt".
				fullFilename = StrReverse(fullFilename)
				' Gestione "extension"
				' Only the file name is searched, so a dot in a folder name is no extension.
				pos = InStr(fullFilename.Split(System.IO.Path.DirectorySeparatorChar)(0), ".")
				If pos Then
					extention = StrReverse(fullFilename.Substring(0, pos - 1))
					'1.Erotne\C<-- 2, il punto va tagliato "-1"
					'1.Erotne\C
					'^-- 1
					fullFilename = fullFilename.Substring(pos)
				End If

				' In the example the remaining "eman\rid\" is cut at its first separator; path
				' keeps that separator and everything after it.
				pos = InStr(fullFilename, System.IO.Path.DirectorySeparatorChar)
				If pos Then
					filename = StrReverse(fullFilename.Substring(0, pos - 1))
					'1.Erotne\C<-- 2, lo slash va tagliato ma va incluso anche il carattere precedente "-1"
					'^---------- +
					path = StrReverse(fullFilename.Substring(pos - 1))
				Else
					' With no separator left the remainder is the whole name and path stays empty,
					' as for "C:name.txt".
					filename = StrReverse(fullFilename)
					'2.Erotne.1C
					'^-- 1
				End If
			End If
		End If

	End Sub

	Public Shared Function getAssemblySimpleName() As String

		Return _
		System.IO.Path.GetFileName( _
		System.Reflection.Assembly.GetExecutingAssembly.GetName.Name _
		)
	End Function

	''' <summary>
	''' Keeps the part of the escaped code base URI after the last "/" and cuts it at the first ".",
	''' so "my.tool.exe" gives "my".
	''' </summary>
	Public Shared Function getAssemblyEntrySimpleName() As String
		Dim an As String = _
		System.Reflection.Assembly.GetEntryAssembly.GetName.EscapedCodeBase
		Dim ip As Integer = an.LastIndexOf("/")

		Return an.Substring(ip + 1).Split(".")(0)
	End Function

	''' <summary>
	''' Returns rootName, or rootName &amp; counterSep &amp; number, followed by the extension with
	''' a dot prepended if needed; names are compared case-insensitively. If brothers is empty,
	''' rootName is returned as is. With stopHole an unused rootName is returned as is; otherwise
	''' the lowest free number from 1 is chosen. Without stopHole the highest number found plus 1 is
	''' used. Example: "Doc.txt", "Doc_1.txt", "Doc_3.txt" with root "Doc", "txt" and "_" give
	''' "Doc_2.txt", or "Doc_4.txt" without stopHole.
	''' </summary>
	Public Shared Function getNextUniqueName( _
	ByVal brothers() As String, _
	ByVal rootName As String, _
	ByVal extention As String, _
	Optional ByVal counterSep As String = "", _
	Optional ByVal stopHole As Boolean = True) As String

		Dim extentionSep As String

		If extention Is Nothing Then extention = ""

		extention = extention.Trim
		extentionSep = ""
		If extention.Length > 0 Then
			If extention.StartsWith(".") Then
				extentionSep = extention
			Else
				extentionSep = "." & extention
			End If
		End If

		Dim _isExtension As Boolean

		_isExtension = (extention.Length > 0)

		Dim rootLength As Integer

		rootLength = rootName.Length
		Dim nameLower As String = rootName.ToLower

		Dim counter As Integer
		Dim brothersCounter As Integer

		If brothers Is Nothing Then
			brothersCounter = 0
		Else
			brothersCounter = brothers.Length
		End If

		If brothersCounter = 0 Then
			getNextUniqueName = rootName
			If _isExtension Then
				getNextUniqueName = getNextUniqueName & extentionSep
			End If

			Return (getNextUniqueName)
		End If

		Dim y As Integer
		Dim i As Integer
		Dim found As Boolean
		Dim suffixes() As String
		Dim counterArray As Integer
		Dim itm_substring As String

		y = brothersCounter
		found = False
		For i = 0 To y - 1
			If Not _isExtension Then
				If brothers(i).ToLower = nameLower Then
					found = True
					Exit For
				End If
			Else
				If brothers(i).ToLower = (nameLower & extentionSep.ToLower) Then
					found = True
					Exit For
				End If
			End If

		Next

		If Not (found) And (stopHole) Then
			getNextUniqueName = rootName
			If _isExtension Then
				getNextUniqueName = getNextUniqueName & extentionSep
			End If

			Return (getNextUniqueName)
		End If

		found = False

		ReDim suffixes(brothersCounter)
		counter = 0
		For i = 0 To brothers.GetUpperBound(0)
			' The extension length is cut from each brother that starts with rootName, and the
			' rest after the separator is trimmed. An empty rest is the bare name. A number up to
			' Short.MaxValue is kept and a larger one throws. Other rests, such as "ument" from
			' "Document", are skipped.
			If nameLower = Left(brothers(i), rootLength).ToLower Then
				itm_substring = brothers(i)
				If _isExtension Then
					itm_substring = itm_substring.Substring(0, Math.Abs(itm_substring.Length - extentionSep.Length))
				End If
				If itm_substring.Length > rootLength Then
					itm_substring = itm_substring.Substring(rootLength + counterSep.Length).Trim
				Else
					itm_substring = ""
				End If

				If itm_substring.Length = 0 Then
					suffixes(counter) = itm_substring
					counter = counter + 1
				ElseIf IsNumeric(itm_substring) Then
					If CDbl(itm_substring) <= Short.MaxValue Then
						suffixes(counter) = itm_substring
						counter = counter + 1
					Else
						Throw New ArgumentOutOfRangeException("Index name", (Short.MaxValue + 1).ToString, "Il numero dei nodi ammessi ha superato il limite consentito.")
					End If
				End If
			End If
		Next
		' If the only match is the bare name, numbering starts at 1. If it is a numbered name,
		' stopHole is False here and the next number follows it.
		If counter = 1 Then
			If suffixes(0).Equals("") Then
				getNextUniqueName = rootName & counterSep & "1"
				If _isExtension Then
					getNextUniqueName = getNextUniqueName & extentionSep
				End If
			Else
				getNextUniqueName = rootName & counterSep & (CInt(suffixes(0)) + 1) & extentionSep
			End If

			Return getNextUniqueName
		End If

		counterArray = 0

		' Tries 1, 2, 3 and so on until no kept suffix equals the candidate; the bare name's empty
		' suffix never blocks a number.
		If stopHole Then
			Dim isFree As Boolean
			Dim candidate As Integer

			candidate = 1
			isFree = True
			While isFree
				y = counter - 1
				For i = 0 To y
					If suffixes(i).Length > 0 Then
						If candidate = CInt(suffixes(i)) Then
							isFree = False
							Exit For
						End If
					End If
				Next
				If isFree Then
					Exit While
				Else
					candidate = candidate + 1
					isFree = True
				End If

			End While
			counterArray = candidate
		Else
			For Each tmpVal As String In suffixes
				If IsNumeric(tmpVal) Then
					If Integer.Parse(tmpVal) > counterArray Then
						counterArray = Integer.Parse(tmpVal)
					End If
				End If
			Next
			counterArray = counterArray + 1
		End If


		getNextUniqueName = rootName & counterSep & counterArray.ToString
		If _isExtension Then
			getNextUniqueName = getNextUniqueName & extentionSep
		End If

		Return (getNextUniqueName)
	End Function

	''' <summary>
	''' Hole-filling form without extension or separator: "Node" and "Node1" give "Node2".
	''' </summary>
	Public Shared Function getNextUniqueName( _
	ByVal brothers() As String, _
	ByVal rootName As String) As String

		Return getNextUniqueName(brothers, rootName, "", "", True)
	End Function

	''' <summary>
	''' Under UAC a process that is not elevated gets False.
	''' </summary>
	Public Shared Function isAdministratorRole() As Boolean
		Dim identity As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()
		Dim winPrincipal As System.Security.Principal.WindowsPrincipal = New System.Security.Principal.WindowsPrincipal(identity)

		Return winPrincipal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)

	End Function
End Class
