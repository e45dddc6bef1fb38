#Region "Imports"

Imports System.ComponentModel
Imports System.Threading
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Text.RegularExpressions

#End Region
Public Class Form1


    Dim dbConn1 As OleDbConnection 'Eigene Datenbankverbindung um kein Lock zu produzieren

    Dim ftWords As Dictionary(Of String, Integer) 'Array das die Wortliste enthält.
    Dim dtWords As DataTable

    ''' <summary>
    ''' Keys from WriteToIndex, used to drop repeated code, record and word combinations.
    ''' </summary>
    Dim ftIndex As HashSet(Of String)
    ''' <summary>
    ''' Column order idWord, Code, Name is what the bulk copy maps by position.
    ''' </summary>
    Dim dtIndex As DataTable 'Datatable das den Feldinhalte des Feldinhaltes enthält.
    Dim ftList As List(Of String) 'Liste der enthaltenen Worte (jedes Wort wird nur einmal indiziiert, um kleiner Indizes zu erreichen)
    Dim ftFields As String 'Liste der zu indizierenden felder

    Dim ftStop As SortedList 'Stoppwort Liste
    ''' <summary>
    ''' Holds Code and Name of each record read in the current IndexTable pass.
    ''' </summary>
    Dim ftRecords As HashSet(Of String) 'Liste der bereits indizierten Worte

    Dim cmdClear As Boolean = False 'Temp Tabellen zuerst löschen
    Dim cmdUpdate As Boolean = False 'Temp Tabelle nicht löschen - nur aktuallisieren
    Dim cmdRebuild As Boolean = False 'Index komplett neu erzeugen
    Dim cmdSilent As Boolean = False 'Kein Formular Anzeigen
    Dim cmdCodes As String = "" 'Komma separierte Liste der Codes, die indiziert werden sollen


    Dim wordID As Integer 'Eindeutiger Volltextindex-Identifier (ID) - unabhängig von der jeweiligen Datenbank... (für ODBC-Verbindungen)

    ''' <summary>
    ''' Any error returns False. Callers pass vbTextCompare, so matching ignores case.
    ''' </summary>
    Function strContains(sString, sSubstring, Optional CompareMode = vbTextCompare)
        On Error GoTo L0
        strContains = (InStr(1, sString, sSubstring, CompareMode) > 0)
        Exit Function
L0:
        strContains = False
    End Function

    ''' <summary>
    ''' A start below 1 is treated as 1. A length of 0 means "to the end". Any error, such as a
    ''' negative length, returns "".
    ''' </summary>
    Function strSub(sString As String, sStart As Integer, Optional ByVal sLength As Integer = 0)
        On Error GoTo L0
        If sStart < 1 Then sStart = 1
        If sLength = 0 Then
            strSub = Mid(sString, sStart)
        Else
            strSub = Mid(sString, sStart, sLength)
        End If

        Exit Function
L0:
        strSub = ""
    End Function

    ''' <summary>
    ''' Lowercases the word and folds ä, ö and ü to a, o and u. For example, "Häuser" becomes
    ''' "hauser".
    ''' </summary>
    Function end_stemming(sIn)
        Dim sOut
        sOut = Replace(LCase(sIn), "ä", "a")
        sOut = Replace(sOut, "ö", "o")
        sOut = Replace(sOut, "ü", "u")

        end_stemming = sOut

    End Function

    Function stem(sIn)
        ' algorithm: http://snowball.tartarus.org/algorithms/german/stemmer.html

        Dim v, c, r1, r2, sSuffix, sOut, i, sLow, x, y, j, k
        Dim vSufEnEr, vSufSt, vSufEnder

        v = "aeiouyäüö"
        c = "bcdfghjklmnpqrstvwxzßUY"
        vSufEnEr = "bdfghklmnrt"
        vSufSt = "bdfghklmnt"
        r1 = "": j = 0
        r2 = "": k = 0
        sLow = LCase(sIn)

        ' ß is expanded before R1 is searched, so the region counts "ss" as two consonants.
        sLow = Replace(sLow, "ß", "ss")

        ' ersetze lange umlaute
        For i = 1 To Len(sLow)
            ' Capital U and Y in the input are written back into the lowered copy; the consonant
            ' set c lists them in capital form.
            If Mid(sIn, i, 1) = "Y" Then
                Mid(sLow, i, 1) = "Y"
            End If
            If Mid(sIn, i, 1) = "U" Then
                Mid(sLow, i, 1) = "U"
            End If

        Next

        ' R1
        ' R1 muss keinen Vokal enthalten , im Gegensatz zu den Vorgaben des Autors

        x = False
        ' R1 starts after the first consonant that follows a vowel. For "laufen" that is
        ' "lauf|en", giving r1 "en" and r2 "". Removing the suffix "en" yields "lauf".
        For i = 1 To Len(sLow)
            y = Mid(sLow, i, 1)
            If InStr(v, y) > 0 Then x = True
            If (InStr(c, y) > 0) And (x) Then
                j = i + 1
                r1 = Mid(sLow, j)
                Exit For
            End If
        Next

        ' R2
        x = False
        For i = 1 To Len(r1)
            y = Mid(r1, i, 1)
            If InStr(v, y) > 0 Then x = True
            If (InStr(c, y) > 0) And (x) Then
                k = i + 1
                r2 = Mid(r1, k)
                Exit For
            End If
        Next

        If (j < 3) And (j > 0) Then
            j = 3
            r1 = Mid(sLow, j)
        End If

        ' A word with no consonant after a vowel, such as "da", skips all suffix removal and is
        ' only lowercased and folded.
        If j = 0 Then Return end_stemming(sLow)

        ' Suffix- endungen
        vSufEnder = Split("e,em,en,ern,er,es", ",")
        sOut = "s"

        For Each sSuffix In vSufEnder
            If r1.endswith(sSuffix) Then

                ' When a region is shorter than the suffix, Mid gets a negative length and strSub
                ' returns "", so the region becomes empty.
                sLow = strSub(sLow, 1, Len(sLow) - Len(sSuffix))
                r1 = strSub(r1, 1, Len(r1) - Len(sSuffix))
                r2 = strSub(r2, 1, Len(r2) - Len(sSuffix))
                Exit For
            Else
                If r1.endswith("s") Then
                    If strContains(vSufEnEr, Mid(sLow, Len(sLow) - 2, 1), vbTextCompare) Then
                        sLow = strSub(sLow, 1, Len(sLow) - 1)
                        r1 = strSub(r1, 1, Len(r1) - 1)
                        r2 = strSub(r2, 1, Len(r2) - 1)

                    End If
                End If
            End If
        Next

        ' Suffix- endungen 2
        vSufEnder = Split("est,er,en", ",")
        sOut = "s"

        For Each sSuffix In vSufEnder
            If r1.endswith(sSuffix) Then
                sLow = strSub(sLow, 1, Len(sLow) - Len(sSuffix))
                r1 = strSub(r1, 1, Len(r1) - Len(sSuffix))
                r2 = strSub(r2, 1, Len(r2) - Len(sSuffix))
                Exit For
            Else
                If r1.endswith("st") Then
                    If strContains(vSufSt, strSub(sLow, Len(sLow) - 3, 1), vbTextCompare) Then
                        If Len(sLow) > 5 Then

                            sLow = strSub(sLow, 1, Len(sLow) - 2)
                            r1 = strSub(r1, 1, Len(r1) - 2)
                            r2 = strSub(r2, 1, Len(r2) - 2)

                        End If
                    End If
                End If
            End If
        Next


        ' Einige Suffix-Endungen aus R2 entfernen
        vSufEnder = Split("end,ung", ",")
        For Each sSuffix In vSufEnder
            ' Start is one before the suffix (clamped to 1), so the tail holds the suffix plus one
            ' preceding character, and strContains searches in it.
            If strContains(strSub(r2, Len(r2) - Len(sSuffix), 0), sSuffix, vbTextCompare) Then
                If strContains(strSub(r2, Len(r2) - Len(sSuffix) - 2, Len(sSuffix)), "ig", vbTextCompare) Then
                    If strSub(sLow, Len(sLow) - Len(sSuffix) - 3, 0) = "e" Then
                        sLow = strSub(sLow, 1, Len(sLow) - Len(sSuffix))
                        r1 = strSub(r1, 1, Len(r1) - Len(sSuffix))
                        r2 = strSub(r2, 1, Len(r2) - Len(sSuffix))
                        Exit For
                    Else
                        sLow = strSub(sLow, 1, Len(sLow) - Len(sSuffix) - 2)
                        r1 = strSub(r1, 1, Len(r1) - Len(sSuffix) - 2)
                        r2 = strSub(r2, 1, Len(r2) - Len(sSuffix) - 2)

                    End If
                Else
                    sLow = strSub(sLow, 1, Len(sLow) - Len(sSuffix))
                    r1 = strSub(r1, 1, Len(r1) - Len(sSuffix))
                    r2 = strSub(r2, 1, Len(r2) - Len(sSuffix))

                End If

                Return end_stemming(sLow)
            End If
        Next

        ' wenn sie in R2 vorkommt und von einem anderen suffix umgeben hier auch l enthaelt entfernen
        ' ig,ik,isch
        vSufEnder = Split("ig,ik,isch", ",")
        For Each sSuffix In vSufEnder
            If strContains(strSub(r2, Len(r2) - Len(sSuffix), 0), sSuffix, vbTextCompare) Then
                If strContains(strSub(sLow, Len(sLow) - Len(sSuffix) - 1, 0), "e", vbTextCompare) Then
                Else
                    sLow = strSub(sLow, 1, Len(sLow) - Len(sSuffix))
                    r1 = strSub(r1, 1, Len(r1) - Len(sSuffix))
                    r2 = strSub(r2, 1, Len(r2) - Len(sSuffix))

                End If
            End If
        Next

        ' lich,heit,
        vSufEnder = Split("lich,heit", ",")
        For Each sSuffix In vSufEnder
            If strContains(strSub(r2, Len(r2) - Len(sSuffix), 0), sSuffix, vbTextCompare) Then
                For Each x In Split("er,en", ",")

                    If strContains(strSub(r1, Len(r1) - Len(sSuffix) - Len(x), 0), x, vbTextCompare) Then
                        sLow = strSub(sLow, 1, Len(sLow) - Len(sSuffix) - Len(x))
                        r1 = strSub(r1, 1, Len(r1) - Len(sSuffix) - Len(x))
                        r2 = strSub(r2, 1, Len(r2) - Len(sSuffix) - Len(x))

                        Exit For
                    Else
                        sLow = strSub(sLow, 1, Len(sLow) - Len(sSuffix))
                        r1 = strSub(r1, 1, Len(r1) - Len(sSuffix))
                        r2 = strSub(r2, 1, Len(r2) - Len(sSuffix))
                        Exit For
                    End If
                Next
            End If
        Next

        ' keit,
        vSufEnder = Split("keit", ",")
        For Each sSuffix In vSufEnder
            If strContains(strSub(r2, Len(r2) - Len(sSuffix), 0), sSuffix, vbTextCompare) Then
                For Each x In Split("er,en", ",")
                    If strContains(strSub(r1, Len(r1) - Len(sSuffix) - Len(x), 0), x, vbTextCompare) Then
                        sLow = strSub(sLow, 1, Len(sLow) - Len(sSuffix) - Len(x))

                        Exit For
                    Else
                        ' keit entfernen
                        sLow = strSub(sLow, 1, Len(sLow) - Len(sSuffix))
                        Exit For

                    End If

                Next
            End If
        Next


        Return end_stemming(sLow)

    End Function
    Function KPhon(sIn As String)
        '/**
        ' *
        ' * Die Kölner Phonetik ist ein phonetischer Algorithmus, der Worte zum Zweck des Suchens in Texten
        '* anhand des Ähnlichkeitsprinzips kodiert. Er wurde 1969 von Hans Joachim Postel veröffentlicht und
        ' * bildet ein Analogon zu Soundex und dem ihm nachfolgenden Daitch-Mokotoff Soundex.
        ' * Die Kölner Phonetik liefert bessere Ergebnisse als Soundex,
        ' * da sich die Maskierung der Laute am Deutschen orientiert. So wird z. B. die Suche nach dem für den
        '* deutschsprachigen Namensraum typischen Anlaut „Sch“ für andere Laute gesperrt, während z. B. das
        ' * speziell amerikanische Lautmuster „th“ zum Laut „t“ übersetzt wird.
        ' */

        ' Beispiele aus http://de.wikipedia.org/wiki/K%C3%B6lner_Phonetik

        ' Fishbane → 387 → F238 ( erweiterter Algorithmus )
        ' Breschnew → 17863 → 17863 ( erweiterter Algorithmus )
        ' Wikipedia → 3412 → W312 ( erweiterter Algorithmus )
        ' Müller → 657 → M460 ( erweiterter Algorithmus )
        ' Meier → 67 → M67


        sIn = UCase(sIn)
        Dim i
        Dim S, sPrev, sNext As String
        S = ""
        sPrev = ""
        sNext = ""
        Dim code As String = ""
        Dim laststate As String = ""
        Dim sOut As String = ""


        For i = 1 To Len(sIn)
            ' sPrev is the previous letter and sNext the following one. At the last letter sNext
            ' keeps the value read one step earlier, which is that same letter.
            If i > 1 Then sPrev = S
            If i < Len(sIn) Then sNext = Mid(sIn, i + 1, 1)
            S = Mid(sIn, i, 1)
            Select Case S
                ' Vowels add a code only at the first position, so "Meier" gives 6 and 7, i.e.
                ' "67".
                Case "A", "E", "I", "J", "O", "U", "Y", "Ä", "Ö", "Ü" : If i = 1 Then code = code & "0"
                Case "B" : code = code & "1"
                Case "P" : If sNext = "H" Then
                        code = code & "3"
                    Else
                        code = code & "1"
                    End If
                Case "D", "T" : If sNext = "C" Or sNext = "S" Or sNext = "Z" Then
                        code = code & "8"
                    Else
                        code = code & "2"
                    End If
                Case "F", "V", "W" : code = code & "3"
                Case "G", "K", "Q" : code = code & "4"
                ' The first C rule that fits gives the one digit. For example, "CARL" gives
                ' C=4, R=7, L=5, so "475", and "CLAUS" gives C=4, L=5, S=8, so "458".
                Case "C" : If (i = 1) And (InStr("AHKLOQRUX", sNext) > 0) Then
                        code = code & "4"
                    ElseIf sPrev <> "S" And sPrev <> "Z" And InStr("AHKOQUX", sNext) > 0 Then
                        code = code & "4"
                    ElseIf sPrev = "S" Or sPrev = "Z" Then
                        code = code & "8"
                    ElseIf (i = 1) And (InStr("AHKLOQRUX", sNext) = 0) Then
                        code = code & "8"
                    ElseIf InStr("AHKOQUX", sNext) = 0 Then
                        code = code & "8"
                    End If

                ' At the first letter sPrev is empty, and InStr with an empty search string returns
                ' 1, so the first letter is checked on its own: a leading X yields 48.
                Case "X" : If i = 1 Or InStr("CKQ", sPrev) = 0 Then
                        code = code & "48"
                    Else
                        code = code & "8"
                    End If
                Case "L" : code = code & "5"
                Case "M", "N" : code = code & "6"
                Case "R" : code = code & "7"
                Case "S", "Z" : code = code & "8"
                Case "ß" : code = code & "8" ' NOT IN ORIGINAL PROPOSAL OF HJOS.POSTEL 1969
            End Select
        Next
        ' Runs of the same digit collapse to one: "4475" becomes "475" and "6557" becomes "657".
        If code <> "" Then
            sOut = code.Substring(0, 1)
            laststate = sOut
            For i = 2 To Len(code)
                S = Mid(code, i, 1)
                If S <> laststate Then sOut = sOut & S
                laststate = S
            Next
        End If
        Return sOut

    End Function

    Function Soundex(sIn As String) 'Soundex Berechnung.
        Dim i
        Dim sCode
        Dim sOut, iPreviousCode, iLenOut, iCode

        sCode = UCase(sIn)
        sOut = ""
        iLenOut = 2
        iPreviousCode = 0
        For i = 1 To Len(sCode)
            ' Letters map by position onto the digit string: B F P V give 1, C to Z give 2, D T
            ' give 3, L gives 4, M N give 5, R gives 6.
            iCode = InStr("BFPVCGJKQSXZDTLMNR", Mid(sCode, i, 1))
            If iCode Then
                iCode = Asc(Mid("111122222222334556", iCode, 1))
                If iCode <> iPreviousCode Then
                    sOut = sOut & Chr(iCode)
                    iPreviousCode = iCode
                    iLenOut = iLenOut + 1
                End If
            Else
                ' Any letter not listed resets the previous code, so a digit repeats after a
                ' vowel. Unlike common Soundex, no first letter is kept. For example, "Müller"
                ' gives M=5, Ü resets, L=4, the second L is skipped, E resets, R=6, so "546".
                iPreviousCode = 0
            End If
        Next
        Soundex = sOut
    End Function

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not dbConn1 Is Nothing Then Exit Sub 'Mono lädt das Formular erneut, wenn ShowInTaskbar das Fenster neu erzeugt.
        ToolStripStatusLabel1.Text = "Version:" & Application.ProductVersion

        ftWords = New Dictionary(Of String, Integer)  'Array das die Wortliste enthält.
        ftIndex = New HashSet(Of String)
        ftList = New List(Of String)   'Liste der enthaltenen Worte (jedes Wort wird nur einmal indiziiert, um kleiner Indizes zu erreichen)
        ftStop = New SortedList   'Stoppwort Liste
        ftRecords = New HashSet(Of String)     'Liste der bereits indizierten Worte

        dtIndex = New DataTable
        dtIndex.Columns.Add("idWord", GetType(Integer))
        dtIndex.Columns.Add("Code", GetType(String))
        dtIndex.Columns.Add("Name", GetType(String))

        dtWords = New DataTable
        dtWords.Columns.Add("ID", GetType(Integer))
        dtWords.Columns.Add("Wort", GetType(String))
        dtWords.Columns.Add("Soundex", GetType(String))
        dtWords.Columns.Add("KP", GetType(String))


        Connect()

        'Eigene DB-Connection
        Dim sDBPath As String
        ' Access uses its own index file: frindex.mdb in the data folder, otherwise beside the
        ' executable. If neither exists, the program ends. Other backends share dbConn.
        If glbDatenanbindung.Contains("Access") Then
            If Dir(glbDatenpfad & "frindex.mdb") <> "" Then
                sDBPath = glbDatenpfad & "frindex.mdb"
            Else
                sDBPath = Application.ExecutablePath
                sDBPath = sDBPath.Substring(0, sDBPath.LastIndexOf(IO.Path.DirectorySeparatorChar)) & "\frIndex.mdb"
            End If

            If Dir(sDBPath) = "" Then
                MsgBox("Datei '" & sDBPath & "' nicht gefunden!. Volltextinidizierung wird abgebrochen!", MsgBoxStyle.Exclamation, "Datei nicht gefunden")
                End
            End If

            dbConn1 = New OleDbConnection("Provider=" & glbProvider & ";Data Source=" & sDBPath)
            dbConn1.Open()
        Else
            dbConn1 = dbConn

        End If

        ' The whole command line, program path included, is split at "/". So "app.exe /UPDATE
        ' /CODE:AD, IN /SILENT" gives the pieces "UPDATE ", "CODE:AD, IN " and "SILENT ".
        Dim cmds() As String = System.Environment.CommandLine.Split("/")
        Dim BGWArguments As Integer = 0

        For i = 0 To cmds.Length - 1
            If cmds(i).ToUpper.Trim = "CLEAR" Then cmdClear = True
            If cmds(i).ToUpper.Trim = "REBUILD" Then cmdRebuild = True
            ' UPDATE is ignored once REBUILD has been seen. If UPDATE comes first, both flags end
            ' up set, and the rebuild check below still picks mode 1.
            If cmds(i).ToUpper.Trim = "UPDATE" And cmdRebuild = False Then cmdUpdate = True
            If cmds(i).ToUpper.Trim = "SILENT" Then cmdSilent = True

            If cmds(i).ToUpper.Trim.StartsWith("CODE:") Then
                ' The code list is wrapped in commas and its blanks are removed, so "CODE:AD, IN"
                ' becomes ",AD,IN,". DoWork searches for ",IN," with the commas, so one code
                ' cannot match inside another. The codes are put in capitals, as DoWork compares
                ' against capitals.
                cmdCodes = "," & cmds(i).Split(":")(1) & ","
                cmdCodes = cmdCodes.Replace(" ", "").ToUpper
            End If
        Next

        System.Diagnostics.Process.GetCurrentProcess().PriorityClass = ProcessPriorityClass.Idle


        If cmdUpdate = True Then BGWArguments = 0
        If cmdRebuild = True Then BGWArguments = 1
        ' Without UPDATE or REBUILD nothing starts; the form waits for a button.
        If cmdRebuild = True Or cmdUpdate = True Then
            If cmdClear = True Then ClearTables()
            If cmdSilent = True Then
                ' Silent mode only hides the form; RunWorkerCompleted ends the program when the
                ' work is done.
                Me.Opacity = 0
                Me.ShowInTaskbar = False
            Else
                ToolStripProgressBar1.Visible = True
                ToolStripProgressBar1.Maximum = 100
                Button1.Enabled = False
                Button2.Enabled = False
            End If


            ' Hintergrundthread wird perüfen ob bereits ein volltextindex existiert - der Index wird nur aktuallisiert!

            BackgroundWorker1.RunWorkerAsync(BGWArguments)


        End If
    End Sub


    Function GetTableFromCode(sCode As String) As String
        Dim sCodes As String = "AD AR AV FO AP TO IN SC NA "
        Dim sTables As String() = {"Adressen", "Archivalien", "AVMedien", "Fotomaterial", "Aktenplan", "Tonträger", "Inventargut", "Schriftgut", "Naturkunde"}

        Try

            ' Each code takes three characters including its blank, so IndexOf \ 3 gives the array
            ' slot. For example, "fo" becomes "FO" at 9, and 9 \ 3 = 3 gives Fotomaterial. Both
            ' lists must stay in the same order.
            GetTableFromCode = sTables(sCodes.IndexOf(sCode.ToUpper) \ 3)
        Catch ex As Exception
            GetTableFromCode = ""
        End Try

    End Function

    Sub DeleteOrphans(sCode As String)
        Dim hsIDs As HashSet(Of String) = New HashSet(Of String)
        Dim sSQL As String

        Dim ftIndex As String = GetTableName("ftIndex")
        Dim SrcTbl As String = GetTableName(GetTableFromCode(sCode))

        ' With CLEAR the index tables were emptied at start, so there is nothing left to remove.
        If cmdClear = True Then Exit Sub 'Ist bereits sauber...

        ' On SQL Server a single statement with a subquery removes the orphans.
        If IsODBC Then
            sSQL = "DELETE FROM " & ftIndex & " WHERE " & ftIndex & ".Code=? AND Name not IN (SELECT Name FROM " & SrcTbl & ")"
            ExecuteSQLWithParameters(dbConn, sSQL, sCode)
            Exit Sub
        End If

        hsIDs.Clear()

        'Bulk Copy geht entweder in eine Datei oder in eine temp Tabelle im SQL-Server. 
        'Das Löschen von verwaisten Datensätzen auf Innerjoins ist hier nicht möglich. 
        'Darum zwei hashsets erstellen und die differnezemenger löschen

        Dim cmd As New OleDb.OleDbCommand("Select Count(*) FROM " & SrcTbl, dbConn)
        Dim res As Object = cmd.ExecuteScalar
        ' All record names of the source table go into hsIDs. Every index row of this code whose
        ' Name is not in it is then deleted.
        sSQL = "SELECT Name FROM " & SrcTbl
        If dbConn.State <> ConnectionState.Open Then dbConn.Open()

        cmd = New OleDb.OleDbCommand(sSQL, dbConn)
        Dim count As Long = 0

        Try
            Dim reader As Data.OleDb.OleDbDataReader = cmd.ExecuteReader
            While reader.Read
                hsIDs.Add(reader(0) & "") 'Ein Datensatz ohne Name (Null) steht im Index unter ""
                BackgroundWorker1.ReportProgress((count * 100) / res, "Lese Daten (" & sCode & ")")
                count += 1
            End While
            reader.Close()


        Catch
            Exit Sub 'Namen unvollständig gelesen: sonst würden gültige Indexeinträge gelöscht
        End Try

        cmd = New OleDb.OleDbCommand("Select Count(*) FROM  ftIndex WHERE Code=?", dbConn1)
        cmd.Parameters.AddWithValue("?", sCode)
        res = cmd.ExecuteScalar
        sSQL = "SELECT Name FROM ftIndex WHERE Code=?"
        If dbConn1.State <> ConnectionState.Open Then dbConn1.Open()

        cmd = New OleDb.OleDbCommand(sSQL, dbConn1)
        cmd.Parameters.AddWithValue("?", sCode)
        count = 0
        Try
            Dim reader As Data.OleDb.OleDbDataReader = cmd.ExecuteReader
            ' A record has one index row per word, so a vanished Name usually appears many times;
            ' deleted keeps it to one DELETE per name.
            Dim deleted As New HashSet(Of String)
            While reader.Read
                If Not hsIDs.Contains(reader(0)) Then
                    If Not deleted.Contains(reader(0)) Then 'Es gibt vereinzelt doppelte Einträge. ( bei 10.000 Datensätzen 6 Stk. bei 2200 index records liegt das lösch log versuch bei 8%)
                        sSQL = "DELETE * FROM ftIndex WHERE Code=? AND Name=?"
                        ExecuteSQLWithParameters(dbConn1, sSQL, sCode, reader(0))
                        deleted.Add(reader(0))
                    End If

                End If
                BackgroundWorker1.ReportProgress((count * 100) / res, "Lösche verwaiste Einträge (" & sCode & ")")
                count += 1
            End While
            reader.Close()


        Catch
        End Try
    End Sub

    Sub ClearTables()
        ' SQL Server empties the tables with TRUNCATE. Access SQL has no TRUNCATE TABLE, so DELETE
        ' FROM is used there.
        If IsODBC Then
            Dim sSQL As String
            sSQL = "TRUNCATE TABLE " & GetTableName("ftWorte")
            ExecuteSQL(dbConn1, sSQL)
            sSQL = "TRUNCATE TABLE " & GetTableName("ftIndex")
            ExecuteSQL(dbConn1, sSQL)
        Else
            Dim sSQL As String
            sSQL = "DELETE FROM " & GetTableName("ftWorte")
            ExecuteSQL(dbConn1, sSQL)
            sSQL = "DELETE FROM " & GetTableName("ftIndex")
            ExecuteSQL(dbConn1, sSQL)

        End If
    End Sub

    ' Tabelle ftWorte: ID Autoincrement, Wort Memo, Soundex String, KP String

    Dim tbl1 As String 'Tabellenname für die Wortliste
    ''' <summary>
    ''' Both table names are resolved on first use and then reused.
    ''' </summary>
    Dim tbl2 As String 'Tabellenname für den Volltextindex.

    Sub WriteWordsToFile(sCode As String)

        ' The word table is emptied and rewritten from ftWords. In update mode ftWords holds the
        ' loaded words plus the new ones, so existing words survive.
        If tbl1 = "" Then tbl1 = GetTableName("ftWorte")
        Dim sSQL As String
        If IsODBC Then
            sSQL = "TRUNCATE TABLE " & tbl1
        Else
            sSQL = "DELETE FROM " & tbl1

        End If
        ExecuteSQL(dbConn1, sSQL)

        Dim count As Integer = 0
        For Each Wort As String In ftWords.Keys
            WriteToWords(Wort, ftWords(Wort), tbl1)
            BackgroundWorker1.ReportProgress((count * 100) / ftWords.Count, "Schreibe Wortliste")
            count += 1
        Next
        BackgroundWorker1.ReportProgress(0, "Version: " & Application.ProductVersion)

    End Sub
    Sub WriteWordsToFileWithBulkCopy(sCode As String)


        Dim TblName As String = GetTableName("ftWorte")
        Dim sSQL As String
        ' The table is truncated before the copy. If the copy fails, the exception is only printed
        ' and the table stays empty.
        sSQL = "TRUNCATE TABLE " & TblName
        ExecuteSQL(dbConn1, sSQL)

        Try
            ' SqlBulkCopy needs a SqlClient connection, so one is built from the global settings
            ' instead of using the OLE DB connection.
            Dim sConnectionString As String = "server=" & glbServer & ";database=" & glbDatabase & ";password=" & glbPWD & ";user id=" & glbUID & ";"
            If glbTrustedConnection Then sConnectionString += "Integrated Security=SSPI"
            ' With the default batch size the whole table is one batch, so a failing copy rolls
            ' back and inserts nothing.
            Dim BulkCopy = New SqlClient.SqlBulkCopy(sConnectionString, SqlBulkCopyOptions.UseInternalTransaction)
            BackgroundWorker1.ReportProgress(0, "Schreibe Wortliste")

            BulkCopy.DestinationTableName = GetTableName("ftWorte")
            BulkCopy.BulkCopyTimeout = 600
            BulkCopy.ColumnMappings.Add("ID", "ID")
            BulkCopy.ColumnMappings.Add("Wort", "Wort")
            BulkCopy.ColumnMappings.Add("Soundex", "Soundex")
            BulkCopy.ColumnMappings.Add("KP", "KP")
            BulkCopy.WriteToServer(dtWords)
            BulkCopy.Close()

        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try
        BackgroundWorker1.ReportProgress(0, "Version: " & Application.ProductVersion)

    End Sub

    Sub WriteToWords(sWord As String, idWort As Integer, tbl As String)
        Dim sSQL As String

        ' The Access path computes Soundex and KPhon here, while the ODBC path stores them in
        ' dtWords when a word is added.
        sSQL = "INSERT INTO " & tbl & "(ID,Wort,Soundex,KP) VALUES (" & idWort & ",'" & Escape(sWord) & "','" & Soundex(sWord) & "','" & KPhon(sWord) & "')"
        ExecuteSQL(dbConn1, sSQL)

    End Sub

    Sub WriteToIndex(sCode As String, sName As String, idWort As Integer)
        Try
            ' The key stands for code, record and word, so each such triple is queued once per
            ' table; ftIndex is cleared at the start of each IndexTable call.
            Dim sHash As String = GetHash(sCode & "__" & sName & "__" & idWort)
            If ftIndex.Contains(sHash) Then Exit Sub ' hashset verwenden 
            ftIndex.Add(sHash)

            Dim row As DataRow = dtIndex.NewRow
            row(0) = idWort
            row(1) = sCode
            row(2) = sName

            dtIndex.Rows.Add(row)
        Catch ex As Exception
            Debug.Print(ex.Message)

        End Try
    End Sub
    Sub WriteIndexToFileWithBulkCopy(sCode As String, mode As Integer)
        Dim sSQL As String
        Dim sKey As String
        Dim sLastKey As String = ""
        Dim TblName As String = GetTableName("ftIndex")


        If dbConn1.State <> ConnectionState.Open Then dbConn1.Open()

        ' Rebuild removes every index row of this code once, before the new rows are copied.
        If mode = 1 Then
            sSQL = "DELETE  FROM " & TblName & " WHERE Code=?"
            ExecuteSQLWithParameters(dbConn1, sSQL, sCode)
        End If

        Dim row As DataRow
        Dim count As Integer

        Dim sConnectionString As String = "server=" & glbServer & ";database=" & glbDatabase & ";password=" & glbPWD & ";user id=" & glbUID & ";"
        If glbTrustedConnection Then sConnectionString += "Integrated Security=SSPI"
        ' No column mappings are set, so SqlBulkCopy maps by position. dtIndex's order idWord,
        ' Code, Name must match the column order of the ftIndex table.
        Dim BulkCopy = New SqlClient.SqlBulkCopy(sConnectionString)

        For Each row In dtIndex.Rows()
            Try
                If mode = 0 Then
                    sSQL = "DELETE FROM " & TblName & " WHERE Code=? AND Name=?"
                    sKey = row(1) & "__" & row(2)
                    ' Only the first row of each run of rows with the same Code and Name triggers
                    ' a DELETE. This relies on dtIndex rows being added record by record.
                    If sKey <> sLastKey Then ExecuteSQLWithParameters(dbConn1, sSQL, row(1), row(2))
                    sLastKey = sKey
                End If

                count += 1
                BackgroundWorker1.ReportProgress((count * 100) / dtIndex.Rows.Count, "Schreibe Index (" & sCode & ")")
            Catch ex As Exception
                Debug.Print(ex.Message)
            End Try
        Next
        Try
            BulkCopy.DestinationTableName = GetTableName("ftIndex")
            BulkCopy.BulkCopyTimeout = 600
            BulkCopy.WriteToServer(dtIndex)

        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try
        BulkCopy.Close()

    End Sub

    Sub WriteIndexToFile(sCode As String, mode As Integer)
        Dim sSQL As String

        Dim count As Integer = 0
        If dbConn1.State <> ConnectionState.Open Then dbConn1.Open()
        If tbl2 = "" Then tbl2 = GetTableName("ftIndex")

        If mode = 1 Then
            sSQL = "DELETE  FROM " & tbl2 & " WHERE Code=?"
            ExecuteSQLWithParameters(dbConn1, sSQL, sCode)
        End If
        Dim row As DataRow

        Dim deleted As New HashSet(Of String)
        For Each row In dtIndex.Rows()
            Try
                If mode = 0 And deleted.Add(row("Name")) Then
                    sSQL = "DELETE  FROM " & tbl2 & " WHERE Code='" & sCode & "' AND Name='" & Escape(row("Name")) & "'"
                    ExecuteSQL(dbConn1, sSQL)
                End If

                sSQL = "INSERT INTO " & tbl2 & "(idWort,Code,Name) VALUES (" & row(0) & ",'" & row(1) & "','" & Escape(row(2)) & "')"
                ExecuteSQL(dbConn1, sSQL)
                BackgroundWorker1.ReportProgress((count * 100) / Me.ftIndex.Count, "Schreibe Index (" & sCode & ")")
            Catch ex As Exception
                Debug.Print(ex.Message)
            End Try
            count += 1

        Next


    End Sub

    Sub ExecuteSQL(dbConn As OleDbConnection, SQL As String)
        'Fer Fall es mal zu Problemen bei der Indizierung kommt, wird hier mit try die execution geschützt und der fehler im Debug Log ausgegeben.
        'Die Funktion verlangsamt den Datenbankzugriff ein wenig. wenn man bei jeder datenbank erzeugung diese nicht benötigt, kann man sie auskommentieren.
        'und den fehler manlauffangen. ( Vergessen das DB zu schließen etc. ) dann kann man lange suchen, was der fehler ist...

        Dim dbCommand As New OleDbCommand(SQL, dbConn)
        'Datenbankverbindung sollte immer schon geöffnet sein. Der Vorteil der ausgelagerten Funktion ist halt, dass sie den Programmablauf nicht stört, wenn sie einen Fehler produziert.
        Try
            dbCommand.ExecuteNonQuery()

        Catch ex As Exception
            Debug.Print(ex.Message & ":" & SQL)
        End Try

    End Sub

    ''' <summary>
    ''' OLE DB parameters are positional: the "?" names are ignored, and values must come in the
    ''' order of the placeholders.
    ''' </summary>
    Private Sub ExecuteSQLWithParameters(dbConn As OleDbConnection, SQL As String, ParamArray values() As Object)
        'Wie ExecuteSQL, die Werte werden als Parameter (?) übergeben.
        Dim dbCommand As New OleDbCommand(SQL, dbConn)
        For Each value As Object In values
            dbCommand.Parameters.AddWithValue("?", value)
        Next
        Try
            dbCommand.ExecuteNonQuery()

        Catch ex As Exception
            Debug.Print(ex.Message & ":" & SQL)
        End Try

    End Sub

    Function LoadFieldList(sCode)
        'Ladet bzw. erzeugt die Felderliste, die bei der indizierung der datensätze verwendet wird.
        Dim selFields As String = ""
        Dim sql
        sql = "SELECT * FROM " & GetTableName("ftFelder") & " WHERE Code=?"
        If dbConn.State <> ConnectionState.Open Then dbConn.Open()

        Dim cmd As OleDbCommand = New OleDbCommand(sql, dbConn)
        cmd.Parameters.AddWithValue("?", sCode)

        Try

            Dim reader As Data.OleDb.OleDbDataReader = cmd.ExecuteReader
            While reader.Read
                selFields = selFields & reader!Feld & ", "
            End While
            reader.Close()

            If selFields.Length > 2 Then selFields = selFields.Remove(selFields.Length - 2)

            If selFields <> "" Then
                ' Code and Name are always put in front because IndexTable reads them by name. For
                ' example, fields Titel and Ort give " Code, Name, Titel, Ort".
                selFields = " Code, Name, " & selFields
            Else
                ' With no configured fields, or on an error, all columns are read.
                selFields = "*"
            End If
            LoadFieldList = selFields
        Catch ex As Exception
            LoadFieldList = "*"
        End Try
    End Function


    Function LoadWordList() As Integer 'Ladet bzw. erzeugt die Wortliste mit IDs. Die ID wird benötigt, um Speicherplatz beim Index zu sparen. Es müssen keine doppellten Worte geladen werden
        ' und es muss der Index nicht doppelt gespeichert werden weil er kompakter ist.

        Dim thisID As Integer
        Dim I As Integer = 0

        ftWords.Clear() 'Hier wird nur die Wortliste neu erstell. Kann also jederzeit optimiert werden.
        dtWords.Clear()

        If dbConn1.State <> ConnectionState.Open Then dbConn1.Open()

        Dim reader As Data.OleDb.OleDbDataReader
        Dim row As DataRow
        Dim wort As String

        Dim sql = "SELECT COUNT(*) FROM " & GetTableName("ftWorte")
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand(sql, dbConn1)
        Dim c As Integer = cmd.ExecuteScalar

        sql = "SELECT * FROM " & GetTableName("ftWorte")
        cmd = New OleDb.OleDbCommand(sql, dbConn1)

        Try
            reader = cmd.ExecuteReader
            While reader.Read
                wort = (reader!Wort & "").ToLower
                ' Words are lowercased and cut to 50 characters. Two words sharing their first 50
                ' characters keep the ID of the first one read.
                If wort.Length > 50 Then
                    wort = wort.Substring(0, 50)
                End If
                If Not ftWords.ContainsKey(wort) Then
                    ftWords.Add(wort, reader!ID)
                    ' dtWords is only filled for ODBC, where it feeds the bulk copy.
                    If IsODBC Then
                        row = dtWords.NewRow
                        row(0) = reader!ID
                        row(1) = wort
                        row(2) = reader!Soundex
                        row(3) = reader!KP
                        dtWords.Rows.Add(row)
                    End If
                End If
                ' The highest ID is tracked instead of the count, so gaps left by deleted words
                ' are not reused. For example, IDs 1, 2 and 5 return 6.
                If reader!ID > thisID Then thisID = reader!ID ' Wegen der eindeutigkeit, weil wenn mal ein wort aus der liste gelöscht wird,wird dieselbe ID mehrmals vergeben.
                BackgroundWorker1.ReportProgress((I * 100) / c, "Lade Wortliste")

                I += 1
            End While
            reader.Close()
            LoadWordList = thisID + 1
        Catch ex As Exception
            ' -1 signals that the word list could not be read.
            LoadWordList = -1
        End Try


    End Function

    Function LoadIndex(sCode As String) 'Ladet bzw. erzeugt die Wortliste mit IDs. Die ID wird benötigt, um Speicherplatz beim Index zu sparen. Es müssen keine doppellten Worte geladen werden
        ' und es muss der Index nicht doppelt gespeichert werden weil er kompakter ist.

        Dim hash As String

        Dim cnt As Integer = 0

        ftIndex.Clear()
        If dbConn1.State <> ConnectionState.Open Then dbConn1.Open()

        Dim row As DataRow

        Dim sql = "SELECT COUNT(*) FROM " & GetTableName("ftIndex") & " WHERE Code=?"
        Dim cmd As OleDbCommand = New OleDbCommand(sql, dbConn1)
        cmd.Parameters.AddWithValue("?", sCode)
        Dim c As Integer = cmd.ExecuteScalar

        sql = "SELECT * FROM " & GetTableName("ftIndex") & " WHERE Code=?"
        cmd = New OleDbCommand(sql, dbConn1)
        cmd.Parameters.AddWithValue("?", sCode)

        Try
            Dim reader As Data.OleDb.OleDbDataReader = cmd.ExecuteReader

            While reader.Read
                hash = reader("Code") & "__" & reader("Name") & "__" & reader("idWort")
                If Not ftIndex.Contains(hash) Then ftIndex.Add(hash)
                row = dtIndex.NewRow
                row(0) = reader!idWort
                row(1) = reader!Code
                row(2) = reader!Name
                dtIndex.Rows.Add(row)
                BackgroundWorker1.ReportProgress((cnt * 100) / c, "Lade Index (" & sCode & ")")
                cnt += 1
            End While


            LoadIndex = True
        Catch
            LoadIndex = False
        End Try

    End Function

    Sub LoadStopList()
        ftStop.Clear()

        Dim sSQL As String = ""
        sSQL = "SELECT * FROM " & GetTableName("ftStoppwort")
        If dbConn.State <> ConnectionState.Open Then dbConn.Open()

        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSQL, dbConn)
        Try

            Dim reader As Data.OleDb.OleDbDataReader = cmd.ExecuteReader
            While reader.Read
                ' The first column is the key. A duplicate key is set once more instead of added,
                ' so it does not end the loading. Lookups use lowercased words against a
                ' case-sensitive comparer.
                ftStop(reader(0)) = Nothing
            End While
            reader.Close()

        Catch ex As Exception
        End Try
    End Sub

    Sub AddWord(w As String, sCode As String, sName As String)
        Try
            ' Words longer than 50 characters are cut to their first 49.
            If w.Length > 50 Then
                w = w.Substring(0, 49)
            End If
            Dim wID As Object

            ' A new word takes the current wordID and the counter moves on; a known word reuses
            ' its ID.
            If Not ftWords.ContainsKey(w.ToLower) Then
                ftWords.Add(w.ToLower, wordID)
                wID = wordID
                ' Only the ODBC path keeps a row. Its Soundex is cut to 49 characters when over
                ' 50, and its KPhon to 9 when over 10.
                If IsODBC Then
                    Dim row As DataRow = dtWords.NewRow
                    row(0) = wID
                    row(1) = w.ToLower
                    Dim KP As String = Soundex(w)
                    If KP.Length > 50 Then
                        KP = KP.Substring(0, 49)
                    End If
                    row(2) = KP
                    KP = KPhon(w)
                    If KP.Length > 10 Then
                        KP = KP.Substring(0, 9)
                    End If
                    row(3) = KP
                    dtWords.Rows.Add(row)
                End If

                wordID = wordID + 1
            Else
                wID = ftWords.Item(w.ToLower)

            End If


            If Not ftList.Contains(w.ToLower) Then WriteToIndex(sCode, sName, wID)
        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try
    End Sub

    Sub IndexSKK(sCode As String) 'Überarbeitung für SKK-Modul
        'SKK und Systematik unterstützen derzeit keinen Volltextindex!

        '   Code und Name nicht generisch möglich, da sich die felder teilweise unterscheiden!
        ftList.Clear()

        Dim tblSKK As String = GetTableName("Schlagwortkreuzkatalog")
        Dim tblSys As String = GetTableName("Systematiken")
        Dim sSQL As String
        Dim count, c As Integer

        sSQL = "Select Count(*) FROM " & tblSKK & " where Code=?"
        Dim cmd1 As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSQL, dbConn)
        cmd1.Parameters.AddWithValue("?", sCode)

        c = cmd1.ExecuteScalar
        sSQL = "Select " & tblSKK & ".*, " & tblSys & ".Bezeichnung FROM " & tblSKK & " Left JOIN " & tblSys & " On ( (" & tblSKK & ".Verweis =" & tblSys & ".Code) And (" & tblSKK & ".Typ = " & tblSys & ".Typ)  ) WHERE " & tblSKK & ".Code=?"
        If dbConn.State <> ConnectionState.Open Then dbConn.Open()

        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSQL, dbConn)
        cmd.Parameters.AddWithValue("?", sCode)
        Dim Wort As String
        Dim rex As Regex = New Regex("\w+")

        Try
            Dim reader As Data.OleDb.OleDbDataReader = cmd.ExecuteReader
            While reader.Read

                ' Only records read by the preceding IndexTable pass are handled. In update mode,
                ' keywords of unchanged records are not added again.
                If ftRecords.Contains(reader("Code") & reader("Name")) Then
                    For Each m As Match In rex.Matches(reader!Verweis) 'Wörter aufsplitten
                        Wort = m.Value.ToLower
                        If Wort.Length > 3 Then 'Keine Stoppworte
                            If Not ftStop.Contains(Wort) Then
                                ' Each keyword word is added twice: once with the Typ value in
                                ' front and once on its own.
                                AddWord(reader("Typ") & Wort, reader("Code"), reader("Name")) 'Man beachte das reader!Verweis den Typ enthält.
                                AddWord(Wort, reader("Code"), reader("Name"))
                            End If
                        End If
                    Next

                    ' Bezeichnung comes from a left join and can be Null; appending "" turns that
                    ' into "".
                    If reader("Bezeichnung") & "" <> "" Then
                        For Each m As Match In rex.Matches(reader!Bezeichnung) 'Wörter aufsplitten
                            Wort = m.Value.ToLower
                            If Wort.Length > 3 Then
                                If Not ftStop.Contains(Wort) Then
                                    AddWord(Wort, reader("Code"), reader("Name"))
                                End If
                            End If
                        Next
                    End If
                End If
                BackgroundWorker1.ReportProgress((count * 100) / c, "Indiziere Schlagworte (" & sCode & ")")


                count += 1
            End While
            reader.Close()

        Catch ex As Exception
        End Try


    End Sub

    Sub IndexTable(sCode As String, Optional mode As Integer = 0)
        Dim trenn As String = ",.'""`!@#$%^&*()_-+=?"
        Dim SrcTbl As String
        Dim FieldValue As String
        Dim sWort As String
        Dim i As Integer
        Dim cnt As Integer = 0
        Dim sName
        Dim dbCommand As OleDbCommand

        Dim counter As Long
        Dim count As Long
        Dim dtStart

        Dim reader As Data.OleDb.OleDbDataReader

        dtStart = Now

        Connect() 'Sicherstellen dass die Datenbankverbindung korrekt geöffnet ist.
        If mode = 0 Then
            ' Each run records its time in sysOptions under the mode's own name;
            ' delete-then-insert keeps one row.
            ExecuteSQL(dbConn, "DELETE FROM " & GetTableName("sysOptions") & " WHERE Name='sysLastFullTextUpdate'")
            ExecuteSQL(dbConn, "INSERT INTO " & GetTableName("sysOptions") & " (Name,Username,Wert) VALUES ('sysLastFulltextUpdate','alle','" & Now.ToString & "')")
        Else
            ExecuteSQL(dbConn, "DELETE FROM " & GetTableName("sysOptions") & " WHERE Name='sysLastFullTextRebuild'")
            ExecuteSQL(dbConn, "INSERT INTO " & GetTableName("sysOptions") & " (Name,Username,Wert) VALUES ('sysLastFulltextRebuild','alle','" & Now.ToString & "')")
        End If

        LoadStopList() 'Stoppworte laden


        ftRecords.Clear() 'Liste mit bereits geladenen Datensätzen löschen. Wenn mode = 1 muss der Index zuerst geleert werden.
        ftIndex.Clear()
        dtIndex.Clear()

        SrcTbl = GetTableName(GetTableFromCode(sCode)) 'Sicherstellen dass die Tabellen-prefixe beachtet werden!!!

        Dim Strwhere As String = ""
        ' Update mode reads only records changed since their last indexing or never indexed;
        ' rebuild reads all of them. The same filter is reused when stamping sysLastFulltext, so
        ' only the records read here get a new stamp.
        If mode = 0 Then Strwhere = " WHERE sysLastChange>sysLastFulltext OR sysLastFulltext is null"

        'Anz. der zu aktuallisierenden record ermitteln

        dbCommand = New OleDbCommand("Select Count(*) FROM " & SrcTbl & Strwhere, dbConn)
        count = dbCommand.ExecuteScalar()

        ' Even with nothing to index, orphaned entries are still removed; for rebuild, whose word
        ' IDs start anew, these are all rows of an emptied table.
        If count = 0 Then 'Kein update erforderlich. Verwaiste Einträge trotzdem löschen
            DeleteOrphans(sCode)
            BackgroundWorker1.ReportProgress(0, "Fertig")
            Exit Sub
        End If

        dbCommand = New OleDbCommand("Select " & LoadFieldList(sCode) & " FROM " & SrcTbl & Strwhere, dbConn)

        reader = dbCommand.ExecuteReader

        Dim rex As Regex = New Regex("\w+")


        While reader.Read
            ftList.Clear() 'Liste der Erfassten Worte Löschen (jeder Wort darf nur einmal indiziiert werden - kleinerer Index) 
            'Die Soundex Tabelle muss als solche komplett neu erzeugt werden!

            Try
                sCode = reader("Code") & ""
                sName = reader("Name") & ""

                ' The key is Code and Name joined without a separator. IndexSKK looks records up
                ' by the same concatenation.
                ftRecords.Add(sCode & sName)

                For i = 0 To reader.FieldCount - 1
                    sWort = reader.GetName(i)

                    ' Fields whose names start with "sys", and the field TS, are never indexed.
                    If sWort.StartsWith("sys") Or sWort = "TS" Then
                        FieldValue = ""
                    Else
                        FieldValue = reader.Item(i) & ""
                        FieldValue = FieldValue.ToLower
                    End If

                    If FieldValue <> "" And Not reader.GetName(i).StartsWith("sys") Then

                        ' "\w+" does not match a dot, so a dot after a digit becomes an underscore
                        ' (a word character) first. A number such as "3.14" then stays one token,
                        ' "3_14", and the loop below turns it back into "3.14".
                        FieldValue = FieldValue.Replace("0.", "0_")
                        FieldValue = FieldValue.Replace("1.", "1_")
                        FieldValue = FieldValue.Replace("2.", "2_")
                        FieldValue = FieldValue.Replace("3.", "3_")
                        FieldValue = FieldValue.Replace("4.", "4_")
                        FieldValue = FieldValue.Replace("5.", "5_")
                        FieldValue = FieldValue.Replace("6.", "6_")
                        FieldValue = FieldValue.Replace("7.", "7_")
                        FieldValue = FieldValue.Replace("8.", "8_")
                        FieldValue = FieldValue.Replace("9.", "9_")


                        'aufsplitten
                        For Each m As Match In rex.Matches(FieldValue) 'Wörter aufsplitten

                            sWort = m.Value
                            ' Tokens of three characters or fewer are never indexed. The length is
                            ' measured before the underscores are turned back, which does not
                            ' change it.
                            If sWort.Length > 3 Then

                                sWort = sWort.Replace("0_", "0.")
                                sWort = sWort.Replace("1_", "1.")
                                sWort = sWort.Replace("2_", "2.")
                                sWort = sWort.Replace("3_", "3.")
                                sWort = sWort.Replace("4_", "4.")
                                sWort = sWort.Replace("5_", "5.")
                                sWort = sWort.Replace("6_", "6.")
                                sWort = sWort.Replace("7_", "7.")
                                sWort = sWort.Replace("8_", "8.")
                                sWort = sWort.Replace("9_", "9.")

                                If Not ftStop.Contains(sWort) Then
                                    AddWord(sWort, sCode, sName)
                                End If
                            End If
                        Next
                    End If
                Next

            Catch ex As Exception


            End Try
            counter += 1

            BackgroundWorker1.ReportProgress((counter * 100) / count, "Indiziere " & SrcTbl)

            ' Cancelling here leaves before the records are stamped and before anything of this
            ' table is written, so the next update picks them up again.
            If BackgroundWorker1.CancellationPending Then reader.Close() : Exit Sub
        End While
        reader.Close()

        'Allen Datens?tzen als indiziert markieren
        ExecuteSQL(dbConn, "UPDATE " & SrcTbl & " SET sysLastFulltext='" & Now.ToString & "'" & Strwhere)

        ' IndexSKK must run after the record loop, because it only indexes records collected in
        ' ftRecords during that loop.
        IndexSKK(sCode) 'Für SKK- SK und vorerst auch KWIC- NA  eigene Funktion implementieren, da hier keine Volltext indizierung möglich
        'ist weil memo-felder. Das Modul wird also von der Funktion ausgelassen.


        If IsODBC Then
            WriteIndexToFileWithBulkCopy(sCode, mode) 'Bulk Copy versautet erstmal alle bisherigen Daten in die temp Tabellen
        Else
            WriteIndexToFile(sCode, mode) 'endgültig über SQL in die Datenbank schreiben
        End If

        'Verwaiste Einträge im Index löschen.
        BackgroundWorker1.ReportProgress(0, "Lösche verwaiste Einträge " & SrcTbl)
        DeleteOrphans(sCode)

        If BackgroundWorker1.CancellationPending Then Exit Sub

        ' The next IndexTable call reopens the connection through Connect.
        dbConn.Close()
    End Sub


    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        ToolStripProgressBar1.Visible = True
        ToolStripProgressBar1.Maximum = 100
        Button1.Enabled = False
        Button2.Enabled = False
        BackgroundWorker1.RunWorkerAsync("0")

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' Erstellt den Volltextindex neu (komplette neuerstellung aller volltextindexdaten)

        Button1.Enabled = False
        Button2.Enabled = False

        ToolStripProgressBar1.Visible = True
        ToolStripProgressBar1.Maximum = 100
        BackgroundWorker1.RunWorkerAsync("1")
    End Sub

    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        ' The mode arrives as an Integer from Form1_Load and as "0" or "1" from the buttons; the
        ' assignment converts both.
        Dim mode As Integer = e.Argument
        If mode = 0 Or cmdCodes <> "" Then
            ' Update, and a rebuild of only some codes, keep the stored IDs, which the index rows
            ' of the other codes point to; LoadWordList returns the highest ID plus one.
            wordID = LoadWordList() 'Wortliste laden und wordID ermitteln
            If wordID = -1 Then Exit Sub 'Wortliste nicht lesbar: neue IDs würden gespeicherte doppelt vergeben
        Else
            ' Rebuild of all codes starts with an empty word list and IDs from 1. Because the word
            ' table is rewritten from ftWords at the end, only words found in this run remain.
            ftWords.Clear()
            dtWords.Clear()
            wordID = 1
        End If

        If cmdCodes = "" Or cmdCodes.Contains(",IN,") Then IndexTable("IN", mode)
        If BackgroundWorker1.CancellationPending Then Exit Sub

        If cmdCodes = "" Or cmdCodes.Contains(",AD,") Then IndexTable("AD", mode)
        If BackgroundWorker1.CancellationPending Then Exit Sub

        If cmdCodes = "" Or cmdCodes.Contains(",AR,") Then IndexTable("AR", mode)
        If BackgroundWorker1.CancellationPending Then Exit Sub

        If cmdCodes = "" Or cmdCodes.Contains(",AV,") Then IndexTable("AV", mode)
        If BackgroundWorker1.CancellationPending Then Exit Sub

        If cmdCodes = "" Or cmdCodes.Contains(",AP,") Then IndexTable("AP", mode)
        If BackgroundWorker1.CancellationPending Then Exit Sub

        If cmdCodes = "" Or cmdCodes.Contains(",SC,") Then IndexTable("SC", mode)
        If BackgroundWorker1.CancellationPending Then Exit Sub

        If cmdCodes = "" Or cmdCodes.Contains(",TO,") Then IndexTable("TO", mode)
        If BackgroundWorker1.CancellationPending Then Exit Sub

        If cmdCodes = "" Or cmdCodes.Contains(",NA,") Then IndexTable("NA", mode)
        If BackgroundWorker1.CancellationPending Then Exit Sub
        'NA und FO, sollten in IN umgezogen werden....

        If cmdCodes = "" Or cmdCodes.Contains(",FO,") Then IndexTable("FO", mode)

        ' The word table is written once, after all tables, because every table draws its IDs from
        ' the one shared list.
        If IsODBC Then
            WriteWordsToFileWithBulkCopy("")
        Else
            WriteWordsToFile("")
        End If

    End Sub

    Private Sub BackgroundWorker1_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        Try


            ' A value outside 0 to Maximum throws, and the Catch drops that one report.
            ToolStripProgressBar1.Value = e.ProgressPercentage
            ' Many reports repeat the same text, so the label is only set and the strip refreshed
            ' when the text changes.
            If e.UserState <> sLastStatus Then
                ToolStripStatusLabel1.Text = e.UserState
                sLastStatus = e.UserState
                StatusStrip1.Refresh()
            End If
            ToolStripStatusLabel1.Invalidate()
        Catch ex As Exception

        End Try

    End Sub

    Dim sLastStatus As String

    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        ToolStripProgressBar1.Visible = False
        Button1.Enabled = True
        Button2.Enabled = True
        ' Command-line runs end the process once the worker finishes.
        If cmdUpdate = True Or cmdRebuild = True Then
            Application.Exit()
            End

        End If
    End Sub

    Private Sub Form1_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Cancellation is only checked between records and tables, so closing waits until the
        ' current step ends; DoEvents keeps the form responsive meanwhile.
        BackgroundWorker1.CancelAsync()
        While BackgroundWorker1.IsBusy
            Application.DoEvents() 'Warten auf den BGW
        End While
    End Sub

    Private Sub StatusStrip1_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles StatusStrip1.ItemClicked

    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim r
        r = MsgBox("Sollen alle Daten des Volltextindexes entfernt werden?", MsgBoxStyle.YesNoCancel, "Volltextindex entfernen")
        If r = MsgBoxResult.Yes Then
            ' Only Yes clears the index; No and Cancel leave it untouched.
            ClearTables()
            MsgBox("Der Volltextindex wurde entfernt", MsgBoxStyle.OkCancel, "Hinweis")

        End If
    End Sub
End Class
