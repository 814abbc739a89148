' Shared helpers with no shared state. They parse day/month/year date strings and compare dates
' with a fixed 30 December 1899 base date. They write and read whole ASCII text files, build a
' timestamp, and read names and folders of the running assemblies. They split a path into drive,
' folder, name and extension, and pick the next free numbered name among sibling names. File
' methods open and close the file within each call and rethrow any failure as a plain Exception
' carrying only the original message.
Imports System.Globalization
Imports System.IO

Public Class MELNOFEN_CShared
    ''' <summary>
    ''' True only for midnight of 30 December 1899 exactly; any time part makes the comparison fail.
    ''' </summary>
    Public Shared Function isB1InitDate(dt As DateTime) As Boolean
        Dim b1dt As New DateTime(1899, 12, 30)
        Return DateTime.Compare(b1dt, dt) = 0
    End Function
    ''' <summary>
    ''' Returns the same base date that isB1InitDate compares against.
    ''' </summary>
    Public Shared Function B1InitDate() As DateTime
        Dim b1dt As New DateTime(1899, 12, 30)
        Return b1dt
    End Function
    ''' <summary>
    ''' Expects "d/m/y h:m:s" with an optional ".fraction", so "05/03/2021 14:07:09.250" gives 5
    ''' March 2021 14:07:09.250. Fields go through implicit String-to-Integer conversion, so
    ''' non-numeric text throws, and a missing time part throws IndexOutOfRangeException at sa(1).
    ''' </summary>
    Public Shared Function getDateTimeFromStringDMYHMS(dt As String) As DateTime
        Dim sa() As String

        sa = dt.Split(" ")
        Dim date1 As String = sa(0)
        Dim time1 As String = sa(1)

        sa = date1.Split("/")
        Dim day1 As Integer = sa(0)
        Dim month1 As Integer = sa(1)
        Dim year1 As Integer = sa(2)

        sa = time1.Split(":")
        Dim hour1 As Integer = sa(0)
        Dim min1 As Integer = sa(1)
        Dim sec1str As String = sa(2)
        sa = sec1str.Split(".")
        Dim sec1 As Integer = sa(0)
        ' Stays 0 without a fraction; the fraction is read as a whole number of milliseconds, so
        ' ".25" gives 25, not 250.
        Dim msec1 As Integer
        If sa.Length > 1 Then
            msec1 = sa(1)
        End If

        Dim d1 As New DateTime(year1, month1, day1, hour1, min1, sec1, msec1)
        Return d1
    End Function

    ''' <summary>
    ''' Uses the same day/month/year parsing, but anything after the first space is ignored and the
    ''' result is at midnight.
    ''' </summary>
    Public Shared Function getDateFromStringDMY(dt As String) As DateTime
        Dim sa() As String

        sa = dt.Split(" ")
        Dim date1 As String = sa(0)

        sa = date1.Split("/")
        Dim day1 As Integer = sa(0)
        Dim month1 As Integer = sa(1)
        Dim year1 As Integer = sa(2)

        Dim d1 As New DateTime(year1, month1, day1)
        Return d1
    End Function

    ''' <summary>
    ''' Appends CRLF to record and writes it as ASCII, where characters outside ASCII become "?".
    ''' mode decides whether the file is created, truncated or appended to, so FileMode.Append adds
    ''' one line per call. record is not changed despite ByRef.
    ''' </summary>
    Public Shared Function Str2AsciiFileEx(ByVal filename As String, ByRef record As String, ByVal mode As FileMode) As Boolean
        Dim aenc As System.Text.Encoding
        aenc = System.Text.Encoding.ASCII
        Dim buffer() As Byte
        Try
            buffer = aenc.GetBytes(record & vbCrLf)
            Using fs As New System.IO.FileStream(filename, mode, IO.FileAccess.Write)
            Dim w As New IO.BinaryWriter(fs)
            w.Write(buffer, 0, buffer.Length)
            buffer = Nothing
            w.Close()
            fs.Close()
            End Using
            GC.Collect()
            Return True
        Catch ex As Exception
            GC.Collect()
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Reads the whole file into one buffer and returns its ASCII text through record.
    ''' CInt(fs.Length) overflows for files past Integer.MaxValue bytes, and that error is rethrown
    ''' like any other.
    ''' </summary>
    Public Shared Function asciiFile2Str(ByVal filename As String, ByRef record As String) As Boolean
        Try
            Using fs As New System.IO.FileStream(filename, FileMode.Open, FileAccess.Read)
            Dim r As New IO.BinaryReader(fs)
            Dim buffer As Byte() = r.ReadBytes(CInt(fs.Length))

            'if you want the data in string format
            r.Close()
            fs.Close()
            Dim ae As New System.Text.ASCIIEncoding
            ' GetUpperBound(0) + 1 is the buffer length; an empty file gives upper bound -1, a
            ' count of 0 and an empty record.
            record = ae.GetString(buffer, 0, buffer.GetUpperBound(0) + 1)
            buffer = Nothing
            End Using
            GC.Collect()
            Return True
        Catch ex As Exception
            GC.Collect()
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Produces "yyyy/MM/dd HH:mm:ss.fff". The clock is read once, so date and time belong to the
    ''' same moment.
    ''' </summary>
    Public Shared Function getTimestamp() As String
        ' The invariant culture's calendar keeps the fields Gregorian whatever the current
        ' culture. Right("00" & n, 2) pads to two digits, so 7 becomes "007" and then "07". The
        ' year is not padded, and the time is local, not UTC.
        Dim oC As Calendar = System.Globalization.CultureInfo.InvariantCulture.Calendar
        Dim sD As Date = System.DateTime.Now
        Dim sData As String = oC.GetYear(sD) & "/" & _
            Right("00" & oC.GetMonth(sD), 2) & "/" & _
            Right("00" & oC.GetDayOfMonth(sD), 2)


        Dim sTime As String = Right("00" & oC.GetHour(sD), 2) & ":" & Right("00" & oC.GetMinute(sD), 2) & ":" _
            & Right("00" & oC.GetSecond(sD), 2) & "." & Right("000" & oC.GetMilliseconds(sD), 3)
        Return sData & " " & sTime

    End Function

    Public Shared Function getAssemblyName() As String
        Return System.IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly.Location)
    End Function
    ''' <summary>
    ''' The trailing separator lets callers append a file name directly.
    ''' </summary>
    Public Shared Function getAssemblyPath() As String
        Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & System.IO.Path.DirectorySeparatorChar
    End Function
    ''' <summary>
    ''' Traced on "C:\dir\sub\file.txt" with "\" as separator, this gives drive "C", path
    ''' "\dir\sub\", filename "file" and extention "txt". The path keeps both separators, and
    ''' neither drive nor extension keeps its ":" or ".". Every output is cleared first, so Nothing
    ''' or a blank name returns all four empty.
    ''' </summary>
    Public Shared Sub splitFileName(fullFilename As String, Optional ByRef drive As String = "", Optional ByRef path As String = "", Optional ByRef filename As String = "",
                                     Optional ByRef extention As String = "")
        drive = ""
        path = ""
        filename = ""
        extention = ""
        If fullFilename Is Nothing Then
            Return
        End If
        fullFilename = fullFilename.Trim
        If fullFilename.Equals("") Then
            Return
        End If
        ' Only a colon in the second position is taken as a drive, so a one-character name skips
        ' this.
        If fullFilename.Length > 1 Then
            If fullFilename.Substring(1, 1).Equals(":") Then
                drive = fullFilename.Substring(0, 1)
                fullFilename = fullFilename.Substring(2)
            End If
        End If
        ' The string is reversed, so the first "." and separator found are the last ones in the
        ' original name. The "." is looked for in the file name only, not in a folder name.
        fullFilename = StrReverse(fullFilename)
        Dim i As Integer = InStr(fullFilename.Split(System.IO.Path.DirectorySeparatorChar)(0), ".")
        If i <> 0 Then
            ' InStr is 1-based, so i - 1 characters precede the dot; "archive.tar.gz" gives
            ' extention "gz" and leaves "archive.tar" as the name.
            extention = StrReverse(fullFilename.Substring(0, i - 1))
            fullFilename = fullFilename.Substring(i)
        End If
        ' Without a separator the whole remainder is the file name and path stays empty. Otherwise
        ' path is reversed from the separator onward, so it ends with that separator.
        i = InStr(fullFilename, System.IO.Path.DirectorySeparatorChar)
        If i <> 0 Then
            filename = StrReverse(fullFilename.Substring(0, i - 1))
            path = StrReverse(fullFilename.Substring(i - 1))
        Else
            filename = StrReverse(fullFilename)
        End If
    End Sub

    ''' <summary>
    ''' Gives the simple name of the assembly containing this code, unlike
    ''' getAssemblyEntrySimpleName, which names the assembly the process started from.
    ''' </summary>
    Public Shared Function getAssemblySimpleName() As String
        Dim f As String
        Dim fn As String
        f = System.Reflection.Assembly.GetExecutingAssembly.GetName().Name
        fn = System.IO.Path.GetFileName(f)
        Return fn
    End Function

    ''' <summary>
    ''' Takes the escaped code base URI, keeps the text after the last "/" and cuts at the first
    ''' ".", so "My.App.exe" gives "My". Characters such as spaces stay in their escaped form.
    ''' </summary>
    Public Shared Function getAssemblyEntrySimpleName() As String
        Dim assemblyname As String = System.Reflection.Assembly.GetEntryAssembly.GetName().EscapedCodeBase
        Dim i As Integer
        i = assemblyname.LastIndexOf("/")
        Dim sa() As String = assemblyname.Substring(i + 1).Split(".")
        Return sa(0)
    End Function

    ''' <summary>
    ''' Comparisons ignore case, and the extension is made to start with ".". Nothing, an empty
    ''' list, or a list without rootName plus extension while stopHole is True returns rootName plus
    ''' extension. Otherwise each brother starting with rootName gives a suffix: empty for the bare
    ''' root, or a number up to Short.MaxValue, above which ArgumentOutOfRangeException is thrown.
    ''' With stopHole True, {"doc", "doc1", "doc3"} gives "doc2"; with stopHole False it gives
    ''' "doc4".
    ''' </summary>
    Public Shared Function getNextUniqueName(ByVal brothers() As String, rootName As String, extention As String, Optional counterSep As String = "",
                                             Optional stopHole As Boolean = True) As String
        If extention Is Nothing Then
            extention = ""
        End If
        extention = extention.Trim
        Dim newname As String
        Dim ext As String = ""
        Dim plusExtention As Boolean
        If extention.Length > 0 Then
            If extention.StartsWith(".") Then
                ext = extention
            Else
                ext = "." & extention
            End If
            plusExtention = True
        End If
        Dim rootlength As Integer = rootName.Length
        Dim rootlower As String = rootName.ToLower
        Dim size As Integer
        If brothers Is Nothing Then
            size = 0
        Else
            size = brothers.Length
        End If

        If size = 0 Then
            newname = rootName
            If plusExtention Then newname = newname & ext
        Else
            Dim i As Integer
            Dim trovato As Boolean
            For i = 0 To size - 1
                If plusExtention Then
                    If brothers(i).ToLower = rootlower & ext.ToLower Then
                        trovato = True
                        Exit For
                    End If
                Else
                    If brothers(i).ToLower = rootlower Then
                        trovato = True
                        Exit For
                    End If
                End If
            Next i
            'Latest version: not modify the root name if is not present. Return the root with extention otherwise.
            If Not trovato Then
                If stopHole Then
                    newname = rootName
                    If plusExtention Then newname = newname & ext
                    Return newname
                End If
            End If

            'now search for the higher index
            Dim suffixes(size) As String
            Dim j As Integer
            j = 0
            For i = 0 To brothers.GetUpperBound(0)
                If brothers(i).Length >= rootlength AndAlso rootlower = brothers(i).Substring(0, rootlength).ToLower Then
                    Dim bro As String = brothers(i)
                    If plusExtention Then
                        ' The extension is removed by length alone, and the next step skips
                        ' counterSep.Length characters after the root without comparing them.
                        bro = bro.Substring(0, Math.Abs(bro.Length - ext.Length))
                    End If
                    If bro.Length > rootlength Then
                        bro = bro.Substring(rootlength + counterSep.Length).Trim
                    Else
                        bro = ""
                    End If
                    If bro.Length = 0 Then
                        suffixes(j) = bro
                        j = j + 1
                        trovato = True
                    Else
                        If IsNumeric(bro) Then
                            ' CDbl lets a long digit string be compared against 32767 without an
                            ' integer conversion overflowing first.
                            If CDbl(bro) <= Short.MaxValue Then
                                suffixes(j) = bro
                                j = j + 1
                            Else
                                Throw New ArgumentOutOfRangeException("Index name", (Short.MaxValue + 1).ToString, "Il numero dei nodi ammessi ha superato il limite consentito.")
                            End If
                        End If
                    End If
                End If
            Next
            ' A single match means either only the bare root exists, so counter 1 follows, or only
            ' one numbered name exists, when stopHole is False, so its counter + 1 follows.
            If j = 1 Then
                If suffixes(0).Equals("") Then
                    newname = rootName & counterSep & "1"
                    If plusExtention Then newname = newname & ext
                Else
                    ' With brothers {"Node_4"}, root "Node", separator "_" and stopHole False,
                    ' this gives "Node_5".
                    newname = rootName & counterSep & (CInt(suffixes(0)) + 1)
                    If plusExtention Then newname = newname & ext
                End If
            Else
                Dim counter As Integer = 0
                If stopHole Then
                    counter = 1
                    Dim notFound As Boolean = True
                    ' At most j suffixes are occupied, so a free counter is found within j + 1
                    ' passes.
                    While True
                        For i = 0 To j - 1
                            If suffixes(i).Length > 0 Then
                                If counter = CInt(suffixes(i)) Then
                                    notFound = False
                                    Exit For
                                End If
                            End If
                        Next
                        If notFound Then Exit While
                        counter = counter + 1
                        notFound = True
                    End While
                Else
                    ' suffixes has size + 1 slots, and the unfilled ones are Nothing, which
                    ' IsNumeric rejects. With no numbered brother the counter stays 0, so the
                    ' result ends in 1.
                    For Each c As String In suffixes
                        If IsNumeric(c) Then
                            If (Integer.Parse(c) > counter) Then
                                counter = Integer.Parse(c)
                            End If
                        End If
                    Next
                    counter = counter + 1
                End If

                newname = rootName & counterSep & counter.ToString
                If plusExtention Then newname = newname & ext
            End If
        End If
        Return newname
    End Function
    ''' <summary>
    ''' Forwards with no extension, no separator and stopHole True.
    ''' </summary>
    Public Shared Function getNextUniqueName(ByVal brothers() As String, rootName As String) As String
        Return getNextUniqueName(brothers, rootName, "")
    End Function
    ''' <summary>
    ''' Tests whether the current Windows identity belongs to the built-in Administrators role;
    ''' under User Account Control a process not running elevated gets False.
    ''' </summary>
    Public Shared Function isAdministratorRole() As Boolean
        Dim rv As Boolean
        Dim principal = New System.Security.Principal.WindowsPrincipal(System.Security.Principal.WindowsIdentity.GetCurrent)
        rv = principal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)
        Return rv
    End Function
End Class
