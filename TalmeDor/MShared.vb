''' <summary>
''' Shared helpers used across the program: locating the config file and application folder, copying
''' an embedded resource to a temp file, reading and writing whole files in ASCII, UTF-16 or UTF-8,
''' escaping apostrophes, wrapping strings or bytes in a stream, and parsing a fixed-layout date
''' string. The file helpers do not throw; they catch every exception, store it with code 999
''' through SetAppError and return False, and the caller then reads the details with
''' GetLastAppError. Both error routines share the single strError record.
''' </summary>
Friend Module MShared

    ''' <summary>
    ''' Character code that ConvertForWrite puts in place of each apostrophe; Chr(1) is one
    ''' character, so the string keeps its length.
    ''' </summary>
    Public Const CHANGE_PER_APICE = 1

    Private Structure InfoError
        Friend CodeError As Integer
        Friend MessageError As String
        Friend Source As String
    End Structure

    ''' <summary>
    ''' One module-wide slot for the latest error. Each SetAppError overwrites all three fields and
    ''' a success never clears them, so GetLastAppError can report an older failure.
    ''' </summary>
    Private strError As InfoError

    ''' <summary>
    ''' The path is the full assembly path plus ".config", so Tool.exe gives Tool.exe.config in the
    ''' same folder. It is returned through fileConfig even when the file does not exist.
    ''' </summary>
    Public Function checkExistConfigFile(ByRef fileConfig As String) As Boolean
        fileConfig = Reflection.Assembly.GetExecutingAssembly.Location & ".config"
        Return IO.File.Exists(fileConfig)
    End Function


    ''' <summary>
    ''' The result always ends with the directory separator, so callers can append a file name
    ''' directly.
    ''' </summary>
    Public Function getAppCurrentDirectory() As String
        Return IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location) &
IO.Path.DirectorySeparatorChar
    End Function


    ''' <summary>
    ''' The resource name gets the namespace of the entry point's declaring type as a prefix. No
    ''' matching resource returns Nothing; otherwise the bytes go to a new temp file whose path is
    ''' returned, and the caller owns that file.
    ''' </summary>
    Public Function extractResource(ByVal resourceName As String) As String
        Dim asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim namesp As String = asm.EntryPoint.DeclaringType.Namespace
        Dim s As IO.Stream = asm.GetManifestResourceStream(namesp & "." & resourceName)

        If s Is Nothing Then
            Return Nothing
        Else
            Dim tempFile As String = IO.Path.GetTempFileName
            ' A VB array bound is the upper index, so buf has Length + 1 elements, but only
            ' s.Length bytes are written and the file matches the resource size.
            Dim buf(s.Length) As Byte
            s.Read(buf, 0, s.Length)
            Dim fs As IO.FileStream = IO.File.Create(tempFile)
            fs.Write(buf, 0, s.Length)
            s.Close()
            fs.Close()
            Return tempFile
        End If
    End Function

    ''' <summary>
    ''' Before any SetAppError call, Code comes back as 0 and both strings as Nothing.
    ''' </summary>
    Public Sub GetLastAppError(ByRef Code As Long, ByRef Descr As String, Optional ByRef Source As String = "")
        With strError
            Code = .CodeError
            Descr = .MessageError
            Source = .Source
        End With
    End Sub


    Public Sub SetAppError(ByVal Code As Long, ByVal Descr As String, Optional ByVal Source As String = Nothing)
        With strError
            .CodeError = Code
            .MessageError = Descr
            .Source = Source
        End With
    End Sub


    ''' <summary>
    ''' Reads every byte, then decodes them as ASCII, where bytes above 127 become "?". On failure
    ''' record is left unchanged and False is returned.
    ''' </summary>
    Public Function asciiFile2Str(ByVal filename As String, ByRef record As String) As Boolean

        Try
            ' Open the file to read from
            Dim fsin As New System.IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read)
            Dim sin As New System.IO.BinaryReader(fsin)
            Dim buffer() As Byte = sin.ReadBytes(fsin.Length)
            sin.Close()
            fsin.Close()

            Dim enc As New System.Text.ASCIIEncoding

            ' The count is buffer.Length, so an empty file yields an empty string.
            record = enc.GetString(buffer, 0, buffer.GetUpperBound(0) + 1)
            buffer = Nothing
            GC.Collect()
            Return True
        Catch ex As Exception
            GC.Collect()
            SetAppError(999, ex.Message, Nothing)
            Return False
        End Try
    End Function

    Public Function unicodeFile2Str(ByVal filename As String, ByRef record As String) As Boolean

        Try
            ' Open the file to read from
            Dim fsin As New System.IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read)
            Dim sin As New System.IO.BinaryReader(fsin)
            Dim buffer() As Byte = sin.ReadBytes(fsin.Length)
            sin.Close()
            fsin.Close()
            Dim enc As New System.Text.UnicodeEncoding

            ' The count equals buffer.Length, so every byte is decoded: a 10-byte file yields 5
            ' characters.
            record = enc.GetString(buffer, 0, buffer.GetUpperBound(0) + 1)
            buffer = Nothing
            GC.Collect()
            Return True
        Catch ex As Exception
            GC.Collect()
            SetAppError(999, ex.Message, Nothing)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' StreamReader skips a leading byte order mark, so it does not appear in record.
    ''' </summary>
    Public Function utf8File2Str(ByVal filename As String, ByRef record As String) As Boolean
        Try
            Dim sr As New IO.StreamReader(filename, System.Text.Encoding.UTF8)
            record = sr.ReadToEnd
            sr.Close()
            GC.Collect()
            Return True
        Catch ex As Exception
            GC.Collect()
            SetAppError(999, ex.Message, Nothing)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' FileMode.Create truncates an existing file. ASCII encoding turns each character outside
    ''' 0-127 into "?".
    ''' </summary>
    Public Function Str2AsciiFile(ByVal filename As String, ByRef record As String) As Boolean
        Dim buf() As Byte

        Dim enc As System.Text.Encoding = System.Text.Encoding.ASCII

        Try
            buf = enc.GetBytes(record)
            Dim fs As New IO.FileStream(filename, IO.FileMode.Create, IO.FileAccess.Write)
            Dim binW As New IO.BinaryWriter(fs)
            binW.Write(buf, 0, buf.Length)
            buf = Nothing
            binW.Close()
            fs.Close()
            GC.Collect()
            Return True
        Catch ex As Exception
            GC.Collect()
            SetAppError(999, ex.Message, Nothing)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' The caller picks the mode. Append creates the file if missing and writes at its end, which
    ''' Trace relies on for its log file.
    ''' </summary>
    Public Function Str2AsciiFile(ByVal filename As String, ByRef record As String, ByVal mode As IO.FileMode) As Boolean
        Dim buf() As Byte

        Dim enc As System.Text.Encoding = System.Text.Encoding.ASCII

        Try
            buf = enc.GetBytes(record)
            Dim fs As New IO.FileStream(filename, mode, IO.FileAccess.Write)
            Dim binW As New IO.BinaryWriter(fs)
            binW.Write(buf, 0, buf.Length)
            buf = Nothing
            binW.Close()
            fs.Close()
            GC.Collect()
            Return True
        Catch ex As Exception
            GC.Collect()
            SetAppError(999, ex.Message, Nothing)
            Return False
        End Try
    End Function

    Public Function Str2AsciiFileNewLine(ByVal filename As String, ByRef record As String, ByVal mode As IO.FileMode) As Boolean

        ' Adds CR LF so each call writes one line; "abc" writes 5 bytes.
        Return Str2AsciiFile(filename, record & vbCrLf, mode)

    End Function


    ''' <summary>
    ''' Writes UTF-16 little-endian. GetBytes emits no byte order mark, so none is written.
    ''' </summary>
    Public Function Str2UnicodeFile(ByVal filename As String, ByRef record As String) As Boolean
        Dim buf() As Byte

        Dim enc As System.Text.Encoding = System.Text.Encoding.Unicode

        Try
            buf = enc.GetBytes(record)
            Dim fs As New IO.FileStream(filename, IO.FileMode.Create, IO.FileAccess.Write)
            Dim binW As New IO.BinaryWriter(fs)
            binW.Write(buf, 0, buf.Length)
            buf = Nothing
            binW.Close()
            fs.Close()
            GC.Collect()
            Return True
        Catch ex As Exception
            GC.Collect()
            SetAppError(999, ex.Message, Nothing)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Only utfType.CodePage is used, to choose one of the shared static encodings.
    ''' </summary>
    Public Function Str2UnicodeFile(ByVal filename As String, ByRef record As String, ByVal utfType As System.Text.Encoding) As Boolean
        Dim buf() As Byte

        Dim enc As System.Text.Encoding = Nothing

        ' The code page, unlike the display name, doesn't change with the UI language. Any code
        ' page not listed leaves enc as Nothing; GetBytes then throws and the function returns
        ' False.
        Select Case utfType.CodePage
            Case 1200
                enc = System.Text.Encoding.Unicode
            Case 1201
                enc = System.Text.Encoding.BigEndianUnicode
            Case 12000
                enc = System.Text.Encoding.UTF32
            Case 65000
                enc = System.Text.Encoding.UTF7
            Case 65001
                enc = System.Text.Encoding.UTF8
        End Select

        Try
            buf = enc.GetBytes(record)
            Dim fs As New IO.FileStream(filename, IO.FileMode.Create, IO.FileAccess.Write)
            Dim binW As New IO.BinaryWriter(fs)
            binW.Write(buf, 0, buf.Length)
            buf = Nothing
            binW.Close()
            fs.Close()
            GC.Collect()
            Return True
        Catch ex As Exception
            GC.Collect()
            SetAppError(999, ex.Message, Nothing)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Nothing becomes an empty string; "l'uomo" becomes "l", Chr(1), "uomo".
    ''' </summary>
    Public Function ConvertForWrite(ByVal sText As String) As String
        If sText Is Nothing Then
            Return ""
        Else
            Return sText.Replace("'", Chr(CHANGE_PER_APICE))
        End If
    End Function

    ''' <summary>
    ''' Doubles each apostrophe, so "it's" becomes "it''s", one character longer per apostrophe.
    ''' </summary>
    Public Function ConvertForWriteEx(ByVal sText As String) As String
        If sText Is Nothing Then
            Return ""
        Else
            Return sText.Replace("'", "''")
        End If
    End Function

    Public Function getStreamFromString(ByVal s As String) As IO.Stream
        ' Encodes with code page 1252; the returned stream starts at position 0 over those bytes.
        Dim buf() As Byte = System.Text.Encoding.GetEncoding(1252).GetBytes(s)
        Return New IO.MemoryStream(buf)
    End Function

    Public Function getStreamFromByte(ByVal buf() As Byte) As IO.Stream
        Return New IO.MemoryStream(buf)
    End Function


    ''' <summary>
    ''' Reads fixed positions: year at 0-3, month 5-6, day 8-9, hour 11-12, minute 14-15, second
    ''' 17-18. The characters at 4, 7, 10, 13 and 16 are never checked, so any separator works.
    ''' Input shorter than 19 characters throws.
    ''' </summary>
    Public Function getSystemFormattedDate(ByVal dt As String) As String
        Dim sYear As String = dt.Substring(0, 4)
        Dim sMonth As String = dt.Substring(5, 2)
        Dim sDay As String = dt.Substring(8, 2)
        Dim sHour As String = dt.Substring(11, 2)
        Dim sMinute As String = dt.Substring(14, 2)
        Dim sSecond As String = dt.Substring(17, 2)

        ' The parts are converted implicitly to Integer, and the DateTime is turned back into a
        ' string in the current culture's format.
        Return New DateTime(sYear, sMonth, sDay, sHour, sMinute, sSecond)
    End Function

End Module
