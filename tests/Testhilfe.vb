Imports System.Data.Common
Imports System.IO
Imports Mono.Data.Sqlite
Imports Npgsql

' Die Tests teilen die Globalen von modDatabase und die Konfiguration neben der exe.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Datenordner aus src/schema.sql mit Testdaten, Konfiguration, Form1 wie beim Start.
''' </summary>
Module Testhilfe
    ''' <summary>
    ''' Three records, of which A-1 is indexed only through its Titel, as ftFelder lists that field
    ''' for AD; I-1 also has a Schlagwortkreuzkatalog row and a Systematiken entry, from which
    ''' Indexzeilen expects ortrheinland, rheinland, region and niederrhein.
    ''' </summary>
    Public Const Datensätze As String =
        "INSERT INTO Inventargut (Code, Name, Titel, Beschreibung, sysLastChange) VALUES ('IN', 'I-1', 'Römische Vase oder Krug', 'Pi ist 3.14 und der Hafen', '2026-01-20 10:00:00');" &
        "INSERT INTO Inventargut (Code, Name, Titel, Beschreibung, sysLastChange) VALUES ('IN', 'I-2', 'Bronze Spiegel', 'Fundort Köln', '2026-01-20 10:00:00');" &
        "INSERT INTO Adressen (Code, Name, Titel, Beschreibung, sysLastChange) VALUES ('AD', 'A-1', 'Museum Ludwig', 'Heumarkt Köln', '2026-01-20 10:00:00');" &
        "INSERT INTO ftFelder (Code, Feld) VALUES ('AD', 'Titel');" &
        "INSERT INTO ftStoppwort (Wort) VALUES ('oder');" &
        "INSERT INTO Schlagwortkreuzkatalog (Code, Name, Typ, Verweis) VALUES ('IN', 'I-1', 'Ort', 'Rheinland');" &
        "INSERT INTO Systematiken (Code, Typ, Bezeichnung) VALUES ('rheinland', 'ORT', 'Region Niederrhein');"

    ''' <summary>
    ''' Wort|Code|Name aller Indexzeilen nach dem Indizieren der Datensätze.
    ''' </summary>
    Public ReadOnly Indexzeilen As String() = Sortiert(
        "römische|IN|I-1", "vase|IN|I-1", "krug|IN|I-1", "3.14|IN|I-1", "hafen|IN|I-1",
        "ortrheinland|IN|I-1", "rheinland|IN|I-1", "region|IN|I-1", "niederrhein|IN|I-1",
        "bronze|IN|I-2", "spiegel|IN|I-2", "fundort|IN|I-2", "köln|IN|I-2",
        "museum|AD|A-1", "ludwig|AD|A-1")

    ''' <summary>
    ''' Ordner der Tests, mit schema.sql und der gebauten exe.
    ''' </summary>
    ReadOnly Bin As String = Path.GetDirectoryName(GetType(Testhilfe).Assembly.Location)

    Public Const IndexAbfrage As String = "SELECT w.Wort, i.Code, i.Name FROM ftIndex i JOIN ftWorte w ON w.ID = i.idWort"

    Function Sortiert(ParamArray aZeilen As String()) As String()
        ' Ordinal order keeps the comparison independent of culture, and sorting both sides makes
        ' it independent of the order in which the database returns rows.
        Return aZeilen.OrderBy(Function(s) s, StringComparer.Ordinal).ToArray
    End Function

    Function AccessOrdner() As String
        ' A random folder under the temp path for each call, so no run finds files from an earlier
        ' one.
        Dim sOrdner As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(sOrdner)
        For Each sDatei In {"frdaten.mdb", "frindex.mdb"}
            Using conn = Sqlite(sOrdner, sDatei)
                ' Both files get the whole schema, so each holds every table, but only frdaten.mdb
                ' gets the records.
                Ausführen(conn, File.ReadAllText(Path.Combine(Bin, "schema.sql")))
            End Using
        Next
        Using conn = Sqlite(sOrdner, "frdaten.mdb")
            Ausführen(conn, Datensätze)
        End Using
        Return sOrdner
    End Function

    Function AccessKonfig(sOrdner As String) As String
        ' Lines end in LF only; Datenpfad names the folder, and the program adds the file names
        ' itself, as the connection string in the start test shows.
        Return "[Einstellungen]" & vbLf & "Datenanbindung=Access" & vbLf & "Datenpfad=" & sOrdner & vbLf
    End Function

    Function Sqlite(sOrdner As String, sDatei As String) As DbConnection
        Dim conn As New SqliteConnection("Data Source=" & Path.Combine(sOrdner, sDatei))
        conn.Open()
        Return conn
    End Function

    Function Postgres() As DbConnection
        ' Fixed credentials of the test database, the same ones the encrypted Datenconnect of
        ' SqlServerTests is said to hold.
        Dim conn As New NpgsqlConnection("Host=localhost;Database=frdaten;Username=frvolltext;Password=frvolltext")
        conn.Open()
        Return conn
    End Function

    ''' <summary>
    ''' Führt die Anweisungen aus; die Werte stehen für @p0, @p1, ...
    ''' </summary>
    Sub Ausführen(conn As DbConnection, sSQL As String, ParamArray aWerte As Object())
        Using cmd = conn.CreateCommand()
            cmd.CommandText = sSQL
            For i As Integer = 0 To aWerte.Length - 1
                Dim p = cmd.CreateParameter()
                ' Parameters are named from @p0 and bound by the provider itself, not through the
                ' OleDbCommand of stubs/OleDb.vb, which numbers from @p1.
                p.ParameterName = "@p" & i
                p.Value = aWerte(i)
                cmd.Parameters.Add(p)
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Die Zeilen als "Wert|Wert|...", sortiert.
    ''' </summary>
    Function Lesen(conn As DbConnection, sSQL As String) As String()
        Dim aZeilen As New List(Of String)
        Using cmd = conn.CreateCommand()
            cmd.CommandText = sSQL
            Using r = cmd.ExecuteReader()
                While r.Read()
                    ' A NULL value becomes an empty text, so a NULL word with ID 16 reads as
                    ' "|16".
                    aZeilen.Add(String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(i) r(i).ToString)))
                End While
            End Using
        End Using
        Return Sortiert(aZeilen.ToArray)
    End Function

    ''' <summary>
    ''' Startet Form1 wie das Programm, mit dieser Konfiguration in glbConfigFile.
    ''' </summary>
    Function Starten(sKonfig As String) As Form1
        ' Each start writes a new temporary config file, which the form reads through
        ' glbConfigFile.
        glbConfigFile = Path.GetTempFileName()
        File.WriteAllText(glbConfigFile, sKonfig)
        ' Reset so that a password from an earlier test cannot make the start test pass.
        glbDatabasePassword = ""
        Dim f As New Form1
        f.Show()
        Return f
    End Function

    Sub Klicken(b As Button, f As Form1)
        b.PerformClick()
        Dim t = Stopwatch.StartNew
        ' Pumps messages while the BackgroundWorker runs, so that its completion handler can run
        ' on this thread; after 120 seconds the wait ends regardless.
        While f.BackgroundWorker1.IsBusy And t.Elapsed.TotalSeconds < 120
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>
    ''' "Volltextindex entfernen" mit dieser Antwort auf die Frage; die Meldung danach mit OK.
    ''' Monos MessageBox kennt ihre Knöpfe an der Aufschrift.
    ''' </summary>
    Sub Entfernen(f As Form1, antwort As DialogResult)
        ' A WinForms timer ticks on this thread even while a message box runs its modal loop, so
        ' it can answer the dialogs that Button3 opens.
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   For Each b In Application.OpenForms.OfType(Of Form).Where(Function(d) Not TypeOf d Is Form1).SelectMany(Function(d) d.Controls.OfType(Of Button)).ToList
                                       ' A DialogResult's name is the button's caption here, such
                                       ' as "Yes" or "Cancel"; OK dismisses the message that
                                       ' follows, and only one button is pressed per tick.
                                       If b.Text = antwort.ToString Or b.Text = "OK" Then
                                           b.PerformClick()
                                           Exit For
                                       End If
                                   Next
                               End Sub
            t.Start()
            f.Button3.PerformClick()
        End Using
    End Sub

    ''' <summary>
    ''' Startet die gebaute exe mit diesen Schaltern auf dem Access-Ordner und wartet, bis sie sich beendet.
    ''' </summary>
    Sub Programm(sOrdner As String, sSchalter As String)
        Dim sExe As String = Path.Combine(Bin, "frVolltextIndex.exe")
        ' The exe reads its configuration from frprog.mdb.config beside itself, so this file
        ' points it at the test's Access folder.
        File.WriteAllText(Path.Combine(Bin, "frprog.mdb.config"), AccessKonfig(sOrdner))
        Using p = Process.Start(New ProcessStartInfo("mono", """" & sExe & """ " & sSchalter) With {.UseShellExecute = False})
            Assert.True(p.WaitForExit(120000))
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub
End Module
