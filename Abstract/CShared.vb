' Shared, stateless helpers for day-of-year conversion, unique sibling names, "@" placeholder
' filling, path splitting, and reading and writing date and time text, plus writing an OLE DB data
' link (UDL) file. InsertString counts its placeholders with HowManyString and returns the text
' unchanged on that function's negative error codes. getTimestamp writes the "yyyy/MM/dd
' HH:mm:ss.fff" layout that getDateTimeFromString reads back. The two GMT and CET parsers apply
' the same offset arithmetic to their own suffixes. The short getNextUniqueName overload forwards
' to the full one with no extension and no separator.
Imports System.Math
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.IO

Friend Class CShared

    ''' <summary>
    ''' Only MSSQLServer is defined; createUDL switches on it to choose the OLE DB provider.
    ''' </summary>
    Public Enum DBType
        MSSQLServer = 0
    End Enum

    Public Const ASC_INSERT As Integer = 64

    ''' <summary>
    ''' Returns the 1-based day of the year by subtracting OLE Automation day numbers, with the time
    ''' of day removed first.
    ''' </summary>
    Public Shared Function dataInt(data As Date) As Integer
        Dim base = New Date(), n As Integer

        Dim g As New GregorianCalendar

        ' Date di base
        base = g.ToDateTime(data.Year, 1, 1, 0, 0, 0, 0)

        ' Data da convertire
        data = g.ToDateTime(data.Year, data.Month, data.Day, 0, 0, 0, 0)

        ' Calcolo il numero di giorni partendo dal 1° gennaio dell'anno
        Dim offset_giorno_inizio As Integer = base.ToOADate() - 1
        ' Both dates are at midnight, so their OA values are whole numbers. If 1 January's OA
        ' value is B, the offset is B-1: 1 January gives 1 and 1 February gives B+31-(B-1)=32.
        n = data.ToOADate() - offset_giorno_inizio
        Return n

    End Function

    ''' <summary>
    ''' Inverse of dataInt, but it always uses the current year. For example, 32 gives 1 February of
    ''' this year, and 0 gives 31 December of the year before.
    ''' </summary>
    Public Shared Function intData(ByVal days As Integer) As Date
        Dim base As New Date

        ' Date di base
        Dim g As New GregorianCalendar
        base = g.ToDateTime(Today.Year, 1, 1, 0, 0, 0, 0)
        Dim offsetGiorno As Integer = base.ToOADate - 1
        base = Date.FromOADate(offsetGiorno + days)
        Return base
    End Function

    ''' <summary>
    ''' Gets the file name of the assembly that contains this class, from its Location.
    ''' </summary>
    Public Shared Function getAssemblyName() As String
        Return Path.GetFileName(Reflection.Assembly.GetExecutingAssembly.Location)
    End Function

    ''' <summary>
    ''' Ends with a separator, so a caller can append a file name directly.
    ''' </summary>
    Public Shared Function getAssemblyPath() As String
        Return Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location) & Path.DirectorySeparatorChar
    End Function

    ''' <summary>
    ''' Builds rootName plus the lowest free counter that no sibling already uses. Name matching
    ''' ignores case, and the counter sits after counterSep and before the extension.
    ''' </summary>
    Public Shared Function getNextUniqueName(ByVal brothers() As String, ByVal rootName As String, ByVal extention As String, _
                                             Optional ByVal counterSep As String = "") As String
        Const NUM_FIRST_NAME As Integer = 1

        Dim n As Integer
        Dim currentNumber As Integer
        Dim predsRoot() As String
        Dim nextUniqueName As String
        Dim extentionFixed As String = ""
        Dim predName As String
        Dim startNameComplete As Boolean, foundRootName As Boolean
        Dim withExtention As Boolean
        Dim rootNameLenght As Integer
        Dim uBound As Integer
        Dim rootNameLowered As String
        Dim n2 As Integer
        Dim rootNameMayContaintsNumberSfx As Boolean

        ' A null extension means none, and "txt" and ".txt" both become ".txt".
        If extention Is Nothing Then extention = ""
        extention = extention.Trim

        If extention.Length > 0 Then
            If extention.StartsWith(".") Then
                extentionFixed = extention
            Else
                extentionFixed = "." & extention
            End If
            withExtention = True
        End If

        rootNameLenght = rootName.Length
        rootNameLowered = rootName.ToLower

        ' A null sibling array is handled like an empty one, so the bare name is returned.
        If brothers Is Nothing Then
            uBound = 0
        Else
            uBound = brothers.Length
        End If

        ' Non esistono nodi
        If uBound = 0 Then
            nextUniqueName = rootName
            If withExtention Then nextUniqueName = nextUniqueName & extentionFixed
            Return nextUniqueName
        End If

        ' Controllo che esiste già /n/
        n2 = uBound
        For n = 0 To n2 - 1
            If withExtention = False Then
                ' Senza estensione
                If brothers(n).ToLower = rootNameLowered Then
                    foundRootName = True
                    Exit For
                End If
            Else
                ' Con estensione
                If brothers(n).ToLower = (rootNameLowered & extentionFixed.ToLower) Then
                    foundRootName = True
                    Exit For
                End If
            End If
        Next

        ' Il nodo è univoco
        If foundRootName = False Then
            nextUniqueName = rootName
            If withExtention Then nextUniqueName = nextUniqueName & extentionFixed
            Return nextUniqueName
        End If

        ' Gives one more slot than there are siblings, which is enough because each sibling adds
        ' at most one entry.
        ReDim predsRoot(n2)

        ' Costruisco la matrice
        n2 = 0
        For n = 0 To brothers.GetUpperBound(0)

            ' Looks only at siblings that start with the root. After the extension and the
            ' separator are removed, what remains is the suffix that may be a number.
            If brothers(n).Length >= rootNameLenght AndAlso rootNameLowered = brothers(n).Substring(0, rootNameLenght).ToLower Then

                predName = brothers(n)

                If withExtention Then
                    predName = predName.Substring(0, Abs(predName.Length - extentionFixed.Length))
                End If

                If predName.Length > rootNameLenght Then
                    predName = predName.Substring(rootNameLenght + counterSep.Length).Trim
                Else
                    predName = ""
                End If


                ' E' esattamente uguale a root
                If predName.Length = 0 Then
                    predsRoot(n2) = predName
                    n2 = n2 + 1
                    rootNameMayContaintsNumberSfx = True


                ElseIf IsNumeric(predName) Then

                    ' Numero troppo alto: fuori controllo
                    If CDbl(predName) <= Short.MaxValue Then
                        predsRoot(n2) = predName
                        n2 = n2 + 1
                    Else
                        Throw New ArgumentOutOfRangeException("Index name", (Short.MaxValue + 1).ToString, "Il numero dei nodi ammessi ha superato il limite consentito.")
                    End If
                End If
            End If
        Next

        ' Nessuno elemento a fianco
        If n2 = 1 Then

            ' Stesso elemento
            If predsRoot(0).Equals("") Then
                nextUniqueName = rootName & counterSep & NUM_FIRST_NAME.ToString()
                If withExtention Then nextUniqueName = nextUniqueName & extentionFixed

            Else
                nextUniqueName = rootName

            End If
        Else

            If rootNameMayContaintsNumberSfx = False Then
                nextUniqueName = rootName
            Else

                ' Tries 1, 2, 3, … until a number appears in no suffix, so gaps are filled first.
                ' Siblings {"doc","doc1","doc2"} give "doc3", and {"doc","doc2"} give "doc1".
                currentNumber = 1
                startNameComplete = True
                While True
                    For n = 0 To n2 - 1
                        If predsRoot(n).Length > 0 Then
                            If currentNumber = CInt(predsRoot(n)) Then
                                startNameComplete = False
                                Exit For
                            End If
                        End If
                    Next

                    If startNameComplete = True Then
                        Exit While
                    End If
                    currentNumber = currentNumber + 1
                    startNameComplete = True
                End While

                nextUniqueName = rootName & counterSep & currentNumber.ToString
                If withExtention Then nextUniqueName = nextUniqueName & extentionFixed

            End If
        End If


        Return nextUniqueName


    End Function

    ''' <summary>
    ''' Same as the full overload, with no extension and no separator.
    ''' </summary>
    Public Shared Function getNextUniqueName(ByVal brothers() As String, ByVal rootName As String) As String
        Return getNextUniqueName(brothers, rootName, "", "")
    End Function

    ''' <summary>
    ''' Replaces each "@" in turn with the trimmed value at the same index. "Hello @, you are @"
    ''' with {"Bob","ok"} gives "Hello Bob, you are ok". Any "@" beyond the supplied values stays as
    ''' it is.
    ''' </summary>
    Public Shared Function InsertString(ByVal str As String, ByVal plsHolders() As String) As String
        Dim i As Integer, n As Integer, inStrCurrentPos As Integer
        Dim leftPart As String
        Dim rightPart As String
        Dim newStr As String
        Dim totalNumber As Integer

        'Specify the number of keywords in a given str
        totalNumber = HowManyString(str, "@")
        ' Any negative error code from HowManyString, such as -1 for an empty str, returns the
        ' input unchanged.
        If totalNumber < 0 Then
            Return str
        End If

        If (plsHolders Is Nothing) Then Return str
        Dim cntArray As Integer = plsHolders.GetUpperBound(0) + 1

        ' Only the smaller of the placeholder count and the value count are replaced, so a short
        ' array is never indexed past its end.
        If totalNumber <= cntArray Then
            n = totalNumber

        Else
            n = cntArray

        End If

        '3.Now, do the real treatment
        inStrCurrentPos = InStr(str, "@")
        Do Until (inStrCurrentPos = 0) Or (i = n)
            leftPart = Left(str, inStrCurrentPos - 1)
            rightPart = Right(str, Len(str) - inStrCurrentPos)
            newStr = leftPart + Trim(plsHolders(i)) + rightPart
            str = newStr
            ' The search goes on after the inserted value, so an @ inside it is left as it is.
            inStrCurrentPos = InStr(inStrCurrentPos + Len(Trim(plsHolders(i))), str, "@")
            i = i + 1
        Loop

        Return str

    End Function

    ''' <summary>
    ''' Counts non-overlapping matches. It returns 0 when both strings are empty, -1 for an empty
    ''' search string, -2 when the match is longer, and -3 for an empty match. For example, "aaaa"
    ''' with "aa" gives 2.
    ''' </summary>
    Public Shared Function HowManyString(ByVal searchString As String, _
                                         ByVal matchString As String) As Integer
        Dim n As Integer
        Dim searchPos, matchLen, searchLen As Integer

        'init
        matchLen = matchString.Length
        searchLen = searchString.Length

        If searchLen + matchLen = 0 Then
            Return 0
        ElseIf (matchLen > 0) And (searchLen = 0) Then
            Return -1
        ElseIf matchLen > searchLen Then
            Return -2
        ElseIf matchLen = 0 Then
            Return -3
        End If

        searchPos = InStr(searchString.ToString(), matchString.ToString())

        Do Until searchPos = 0
            ' In Visual Basic, True converts to -1, so subtracting the comparison adds one for
            ' each match found.
            n -= (searchPos > 0)
            ' Searching resumes after the whole match, which is why matches are never counted
            ' overlapping.
            searchPos = InStr(searchPos + matchLen, (searchString.ToString()), _
                              matchString.ToString())
        Loop

        Return n

    End Function

    Public Shared Function getAssemblyVersion() As String

        Return Reflection.Assembly.GetExecutingAssembly.GetName().Version.ToString
    End Function

    ''' <summary>
    ''' Splits a path into its parts, all passed back ByRef. On Windows, "C:\dir\file.txt" gives
    ''' drive "C" (no colon), path "\dir\" (separators kept at both ends), filename "file" and
    ''' extension "txt" (no dot).
    ''' </summary>
    Public Shared Sub splitFileName(ByVal fullFilename As String, Optional ByRef drive As String = "",
                                    Optional ByRef path As String = "", Optional ByRef filename As String = "",
                                    Optional ByRef extention As String = "")
        Dim idx As Integer


        ' Inizializzo variabili
        drive = ""
        path = ""
        filename = ""
        extention = ""

        ' Every output has already been reset to empty, so a null or blank input passes back empty
        ' parts.
        If fullFilename Is Nothing Then Exit Sub
        fullFilename = fullFilename.Trim
        If fullFilename.Equals("") Then Exit Sub

        ' Elimina eventuali drive all'inizio del percorso
        If fullFilename.Length > 1 Then

            If fullFilename.Substring(1, 1).Equals(":") Then
                drive = fullFilename.Substring(0, 1)
                fullFilename = fullFilename.Substring(2)
            End If
        End If


        ' Inverte la stringa per analizzarla da destra
        fullFilename = StrReverse(fullFilename)

        ' Ricava l'estensione
        ' Only the file name is searched, so a dot in a folder name is no extension. A nonzero
        ' InStr counts as True; with no dot the extension stays empty.
        idx = InStr(fullFilename.Split(System.IO.Path.DirectorySeparatorChar)(0), ".")
        If idx Then
            extention = StrReverse(fullFilename.Substring(0, idx - 1))
            fullFilename = fullFilename.Substring(idx)
        End If

        ' Ricava il nome del file e il path 
        idx = InStr(fullFilename, System.IO.Path.DirectorySeparatorChar)
        If idx Then
            filename = StrReverse(fullFilename.Substring(0, idx - 1))
            path = StrReverse(fullFilename.Substring(idx - 1))
        Else
            filename = StrReverse(fullFilename)
        End If

    End Sub

    ''' <summary>
    ''' Adds the platform separator only when it is missing, so calling it twice adds it once. A
    ''' null path throws.
    ''' </summary>
    Public Shared Function endWithCharPath(ByVal path As String) As String
        If path.EndsWith(System.IO.Path.DirectorySeparatorChar) = False Then
            path &= System.IO.Path.DirectorySeparatorChar
        End If

        Return path
    End Function

    ''' <summary>
    ''' Gives the assembly's simple name from its AssemblyName, without an extension.
    ''' </summary>
    Public Shared Function getAssemblySimpleName() As String
        Return Path.GetFileName(Reflection.Assembly.GetExecutingAssembly.GetName.Name)
    End Function

    ''' <summary>
    ''' Reads the length through FileInfo, which throws FileNotFoundException if the file does not
    ''' exist.
    ''' </summary>
    Public Shared Function getFileSize(ByVal filename As String) As Long
        Dim nfo As FileInfo
        nfo = New FileInfo(filename)

        Return nfo.Length
    End Function

    ''' <summary>
    ''' Uses the calling assembly's CodeBase, which is a URI string, unlike the Location used by
    ''' getAssemblyPath. The directory is taken from that URI text.
    ''' </summary>
    Public Shared Function getCurrentDirectory() As String
        Dim codeBase As String = System.Reflection.Assembly.GetCallingAssembly().GetName().CodeBase

        Dim result As String = System.IO.Path.GetDirectoryName(codeBase)

        Return result
    End Function

    ''' <summary>
    ''' Each pass turns pairs of spaces into one, and passes repeat until the length stops changing.
    ''' For example, four spaces become two, then one. Tabs are left untouched.
    ''' </summary>
    Public Shared Function normalizeSpace(ByVal s As String) As String

        Dim sLen As Integer

        Do
            sLen = s.Length
            s = s.Replace("  ", " ")
        Loop While s.Length <> sLen

        Return s
    End Function

    ''' <summary>
    ''' Cuts the source into pieces of len characters. "abcdefg" with 3 gives {"abc","def","g"}. A
    ''' null source or a len of 0 or less gives an empty array, and a len above the length gives the
    ''' whole string as one piece.
    ''' </summary>
    Public Shared Function splitLen(ByVal source As String, ByVal len As Integer) As String()
        Dim tmp As New List(Of String)

        Do

            If source Is Nothing Then Exit Do
            If len > source.Length Then tmp.Add(source)

            If len <= 0 Or len > source.Length Then Exit Do

            Dim sum As Integer = 0
            Dim startIdx As Integer = 0
            Dim s As String = source

            While sum < s.Length
                startIdx = sum
                Dim el As String
                ' The last piece may be shorter. len is set to its length so that sum reaches
                ' s.Length and the loop ends.
                If startIdx + len <= source.Length Then
                    el = s.Substring(startIdx, len)
                Else
                    el = s.Substring(startIdx)
                    len = el.Length
                End If

                sum += len
                tmp.Add(el)
            End While

            Exit Do
        Loop

        Return tmp.ToArray()
    End Function

    ''' <summary>
    ''' Formats the current local time as "yyyy/MM/dd HH:mm:ss.fff" with the invariant calendar.
    ''' Each part is zero-padded with Right, so the widths are fixed.
    ''' </summary>
    Public Shared Function getTimestamp() As String
        Dim cl As Calendar = CultureInfo.InvariantCulture.Calendar
        Dim timestamp As String
        Dim dataStr As String
        ' The clock is read once, so date and time belong to the same moment.
        Dim oggi As Date = Date.Now

        ' Data attuale
        dataStr = cl.GetYear(oggi) & "/" & Right("00" & cl.GetMonth(oggi), 2) & "/" & Right("00" & cl.GetDayOfMonth(oggi), 2)

        ' Ora attuale
        timestamp = Right("00" & cl.GetHour(oggi), 2) & ":" & Right("00" & cl.GetMinute(oggi), 2) & ":" & _
                                   Right("00" & cl.GetSecond(oggi), 2) & "." & Right("000" & cl.GetMilliseconds(oggi), 3)


        Return dataStr & " " & timestamp

    End Function

    ''' <summary>
    ''' Crea partendo da una data rappresentata come stringa il giusto formato data. Il formato
    ''' in ingresso rappresenta la data in formato interno yyyy/mm/dd hh:nn:ss.tttt
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getDateTimeFromString(ByVal dt As String) As Date
        ' The text must hold a space between the date and the time, or sp(1) throws. Milliseconds
        ' are read as a number, so ".5" means 5 ms, not 500.
        Dim dateToken, timeToken As String    'Token per data e ora
        Dim vDate, vTime As String            'Stringhe per data e ora con eventuali millisecondi
        Dim secs, hour, min As Integer        'Secondi, ora, minuti
        Dim milliseconds As Integer           'Millisecondi
        Dim year, day, month As Integer       'Anno, giorno, mese

        Dim sp() As String

        dateToken = dt
        sp = dateToken.Split(" ")
        dateToken = sp(0)
        timeToken = sp(1)

        vDate = dateToken
        sp = vDate.Split("/")
        year = CInt(sp(0))
        month = CInt(sp(1))
        day = CInt(sp(2))

        vTime = timeToken
        sp = vTime.Split(":")
        hour = CInt(sp(0))
        min = CInt(sp(1))

        Dim vSec As String
        vSec = sp(2)
        sp = vSec.Split(".")

        secs = CInt(sp(0))
        If sp.Length > 1 Then
            milliseconds = CInt(sp(1))
        End If

        ' Out-of-range fields, such as a month of 13 or milliseconds above 999, make the Date
        ' constructor throw.
        Return New Date(year, month, day, hour, min, secs, milliseconds)

    End Function

    ''' <summary>
    ''' "r" is the RFC 1123 layout ending in "GMT". Input ending in a numeric offset such as "+0200"
    ''' is local time at that offset, shifted back to GMT. If nothing parses, the default Date is
    ''' returned.
    ''' </summary>
    Public Shared Function getDateTimeFromGMTTimeString(ByVal dtValue As String, Optional ByVal inLocalTime As Boolean = False) As Date
        ' The function name serves as the result variable, so every Exit Function returns the
        ' value it holds at that moment.
        getDateTimeFromGMTTimeString = New Date

        ' E' la codifica esatta
        If Date.TryParseExact(dtValue, "r", CultureInfo.InvariantCulture, DateTimeStyles.None,
                              getDateTimeFromGMTTimeString) Then
            Exit Function
        End If
        ' Worked example: text ending "12:00:00 +0200" is parsed as "12:00:00 GMT", and then -2
        ' hours and -0 minutes give 10:00. With "-0130", the value "-01" adds 1 hour and "-30"
        ' adds 30 minutes.
        If Regex.IsMatch(dtValue, "[+|-]\d{4}$") Then

            ' Data/Ora in formato non GMT
            Dim gmtValue As String = dtValue.Substring(0, dtValue.LastIndexOf(" ")) & " GMT"

            ' If this second parse fails, the default Date is returned, as the summary describes.
            If Not Date.TryParseExact(gmtValue, "r", CultureInfo.InvariantCulture, DateTimeStyles.None,
                               getDateTimeFromGMTTimeString) Then
                Exit Function
            End If

            ' Se non richiesta in local time
            If inLocalTime = False Then
                ' Toglie ore e minuti dell'offset, entrambi con il suo segno, per tornare a GMT
                getDateTimeFromGMTTimeString = getDateTimeFromGMTTimeString.AddHours(-Integer.Parse(dtValue.Substring(dtValue.LastIndexOf(" ") + 1, 3)))
                ' Joining the offset's sign to its last two digits gives the minutes the same sign
                ' as the hours.
                getDateTimeFromGMTTimeString = getDateTimeFromGMTTimeString.AddMinutes(-Integer.Parse(dtValue.Substring(dtValue.LastIndexOf(" ") + 1, 1) & dtValue.Substring(dtValue.Length - 2)))
                Exit Function
            End If

            ' When local time is wanted, the wall-clock value shown at the offset is kept and
            ' parsed with AssumeLocal, without any shift.
            getDateTimeFromGMTTimeString = Date.ParseExact(gmtValue, "r", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal)

        End If
    End Function

    ''' <summary>
    ''' Works like getDateTimeFromGMTTimeString, but for text ending in an offset followed by "
    ''' (CET)", such as "… 12:00:00 +0100 (CET)".
    ''' </summary>
    Public Shared Function getDateTimeFromCETTimeString(ByVal dtValue As String, Optional ByVal inLocalTime As Boolean = False) As Date
        getDateTimeFromCETTimeString = New DateTime

        ' E' la codifica esatta
        If Date.TryParseExact(dtValue, "r", CultureInfo.InvariantCulture, DateTimeStyles.None,
                              getDateTimeFromCETTimeString) Then
            Exit Function
        End If


        If Regex.IsMatch(dtValue, "[+|-]\d{4} \(CET\)$") Then

            Dim ora As String

            ' Data/Ora in formato non GMT
            ora = dtValue.Substring(0, dtValue.LastIndexOf(" "))
            ' ora holds the text without " (CET)". Removing the offset as well leaves "… 12:00:00
            ' GMT", which the "r" layout accepts.
            dtValue = ora.Substring(0, ora.LastIndexOf(" ")) & " GMT"


            If Not Date.TryParseExact(dtValue, "r", CultureInfo.InvariantCulture, DateTimeStyles.None,
                               getDateTimeFromCETTimeString) Then
                Exit Function
            End If

            ' Se non richiesta in local time
            If inLocalTime = False Then
                ' Toglie ore e minuti dell'offset, entrambi con il suo segno, per tornare a GMT
                getDateTimeFromCETTimeString = getDateTimeFromCETTimeString.AddHours(-Integer.Parse(ora.Substring(ora.LastIndexOf(" ") + 1, 3)))
                ' For "+0100", the hours "+01" and minutes "+00" move 12:00 back to 11:00.
                getDateTimeFromCETTimeString = getDateTimeFromCETTimeString.AddMinutes(-Integer.Parse(ora.Substring(ora.LastIndexOf(" ") + 1, 1) & ora.Substring(ora.Length - 2)))
                Exit Function
            End If

            ' When local time is wanted, the clock time is kept, as in the GMT version.
            getDateTimeFromCETTimeString = Date.ParseExact(dtValue, "r", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal)

        End If
    End Function

    ''' <summary>
    ''' Gives "yyyy/MM/dd HH:mm:ss" without milliseconds. Each integer becomes a string by implicit
    ''' conversion before PadLeft, and the year is not padded.
    ''' </summary>
    Public Shared Function getSQLFormattedDate(ByVal dt As Date) As String
        Dim giorno, mese, anno As String
        Dim minuti, secondi, ore As String

        anno = dt.Year
        mese = dt.Month
        giorno = dt.Day
        ore = dt.Hour
        minuti = dt.Minute
        secondi = dt.Second

        ' Data e ora
        Return anno & "/" & mese.PadLeft(2, "0") & "/" & giorno.PadLeft(2, "0") & " " & _
               ore.PadLeft(2, "0") & ":" & minuti.PadLeft(2, "0") & ":" & secondi.PadLeft(2, "0")

    End Function

    ''' <remarks>http://it.kioskea.net/forum/affich-359688-creer-un-fichier-udl-en-vb-net</remarks>
    Public Shared Sub createUDL(ByVal udlFilename As String, ByVal dbType As CShared.DBType, _
                                ByVal dataSource As String, _
                                ByVal catalog As String, _
                                ByVal user As String, _
                                ByVal pwd As String)
        ' Writes a UDL text file encoded as UTF-16 little-endian. It contains the "[oledb]"
        ' header, the comment line and one connection string that includes the user and the
        ' password.
        Dim udlHeader As String
        Dim udlData As String
        Dim udlDataB() As Byte

        ' A binary open keeps the old bytes past those written, so an older file goes first.
        File.Delete(udlFilename)
        ' In binary mode, the record number given to FilePut is a 1-based byte position, so the
        ' two bytes below land at the start of the file.
        FileOpen(1, udlFilename, OpenMode.Binary, OpenAccess.Write)

        '1° Bytes Little-Endian
        FilePut(1, CByte(&HFF), 1)
        FilePut(1, CByte(&HFE), 2)

        'Intestazione udl file
        udlHeader = "[oledb]" & vbNewLine
        udlDataB = System.Text.Encoding.Unicode.GetBytes(udlHeader)

        ' With no position given, each FilePut writes at the current position, so the parts follow
        ' each other in call order.
        FilePut(1, udlDataB)
        udlHeader = "; Everything after this line is an OLE DB initstring" & vbNewLine
        udlDataB = System.Text.Encoding.Unicode.GetBytes(udlHeader)

        FilePut(1, udlDataB)

        Dim provider As String = ""

        Select Case dbType
            Case DBType.MSSQLServer
                provider = "SQLOLEDB.1"
        End Select

        ' For any type other than MSSQLServer, the provider would stay empty.
        udlData = String.Format("Provider={0};Password={1};Persist Security Info=True;User ID={2};Initial Catalog={3};Data Source={4}", _
                                provider, pwd, user, catalog, dataSource)

        udlDataB = System.Text.Encoding.Unicode.GetBytes(udlData)
        FilePut(1, udlDataB)

        'Da qui:http://it.kioskea.net/forum/affich-359688-creer-un-fichier-udl-en-vb-net
        FileClose(1)

        'La realizzazione di un file udl in Vb non è cosi banale come sembriamo ...

    End Sub



End Class
