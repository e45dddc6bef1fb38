Imports System.Data.Common

''' <summary>
''' Start, Aktualisieren, Neu erzeugen, Entfernen und unbeaufsichtigte Läufe auf dem Access-Weg: frdaten.mdb und frindex.mdb sind SQLite-Dateien (stubs/OleDb.vb).
''' </summary>
Public Class AccessTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test works on its own fresh folder with
    ''' the schema and the records of Datensätze.
    ''' </summary>
    Private ReadOnly sOrdner As String = AccessOrdner()

    Private Function Daten() As DbConnection
        Return Sqlite(sOrdner, "frdaten.mdb")
    End Function

    Private Function Index() As DbConnection
        Return Sqlite(sOrdner, "frindex.mdb")
    End Function

    <Fact>
    Sub Start_liest_die_Konfiguration_und_entschlüsselt_das_Kennwort()
        Using f = Starten(AccessKonfig(sOrdner) & "Database Password=Nv2T0PLrHi6DGTGTz9G6YS==" & vbLf)
            Assert.StartsWith("Version:", f.ToolStripStatusLabel1.Text)
            Assert.Equal("Access", glbDatenanbindung)
            Assert.Equal("geheim", glbDatabasePassword)
            ' The password is appended as the Jet option, and the path keeps the Windows backslash
            ' before the file name.
            Assert.Equal("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & sOrdner & "\frdaten.mdb;Jet OLEDB:Database Password=geheim", glbConnectionString)
            ' Opening shows the string is usable: the OleDbConnection of stubs/OleDb.vb reads only
            ' Data Source and turns the backslash into the platform's separator.
            dbConn.Open()
        End Using
    End Sub

    <Fact>
    Sub Aktualisieren_indiziert_Felder_und_Schlagworte_und_stempelt_die_Datensätze()
        ' TS is filled in every record so that its absence from the index is a real check, and the
        ' old sysLastFulltextUpdate row shows below that only one such row is left.
        Ausführen(Daten(), "ALTER TABLE Inventargut ADD COLUMN TS TEXT; UPDATE Inventargut SET TS='Zeitstempel';" &
                  "INSERT INTO sysOptions (Name, Username, Wert) VALUES ('sysLastFulltextUpdate', 'alle', 'alt')")
        Using f = Starten(AccessKonfig(sOrdner))
            Klicken(f.Button1, f)
        End Using

        ' Keine Stoppworte, nichts unter vier Zeichen, nichts aus sys*, TS und Feldern außerhalb von ftFelder.
        Assert.Equal(Indexzeilen, Lesen(Index(), IndexAbfrage))
        Assert.Equal({"ludwig|432|5234"}, Lesen(Index(), "SELECT Wort, Soundex, KP FROM ftWorte WHERE Wort='ludwig'"))
        Assert.Equal({"sysLastFulltextUpdate"}, Lesen(Daten(), "SELECT Name FROM sysOptions"))
        ' Every record is stamped; the next test shows that a record is read again only when its
        ' sysLastChange moves past this stamp.
        Assert.Equal({"0"}, Lesen(Daten(), "SELECT COUNT(*) FROM Inventargut WHERE sysLastFulltext IS NULL"))
    End Sub

    <Fact>
    Sub Zweites_Aktualisieren_liest_nur_Geändertes_behält_die_IDs_und_löscht_Verwaistes()
        Using f = Starten(AccessKonfig(sOrdner))
            Klicken(f.Button1, f)
            Dim aVorher = Lesen(Index(), "SELECT Wort, ID FROM ftWorte")
            ' I-1 ändert sich ohne neues sysLastChange, I-2 einen Monat nach seinem Stempel; ein Datensatz
            ' ohne Name wird als erster gelesen, ein Wort ohne Text als letztes.
            Ausführen(Daten(), "UPDATE Inventargut SET Titel='Römische Amphore' WHERE Name='I-1';" &
                      "UPDATE Inventargut SET Titel='Bronze Spiegelglas', sysLastChange=@p0 WHERE Name='I-2';" &
                      "INSERT INTO Inventargut (rowid, Code, Titel) VALUES (0, 'IN', 'oder'); DELETE FROM Adressen", Now.AddMonths(1))
            ' A word row with a NULL text and ID 16, above the 15 words of the first run, so the
            ' next new word must get 17.
            Ausführen(Index(), "INSERT INTO ftWorte (ID, Wort) VALUES (16, NULL)")
            Klicken(f.Button1, f)

            ' No word is removed from ftWorte, not even spiegel or the words of the deleted
            ' Adressen record; only spiegelglas is added, with ID 17.
            Assert.Equal(Sortiert(aVorher.Concat({"|16", "spiegelglas|17"}).ToArray), Lesen(Index(), "SELECT Wort, ID FROM ftWorte"))
            ' I-1 keeps its old rows because its title changed without a new sysLastChange; I-2 is
            ' indexed again without spiegel; A-1's rows go with its record; the new record titled
            ' 'oder' adds nothing, as that is a stop word.
            Assert.Equal(Sortiert(Indexzeilen.Where(Function(z) z.EndsWith("|I-1")).Concat({"bronze|IN|I-2", "spiegelglas|IN|I-2", "fundort|IN|I-2", "köln|IN|I-2"}).ToArray),
                         Lesen(Index(), IndexAbfrage))
        End Using
    End Sub

    <Fact>
    Sub Neu_erzeugen_liest_alle_Datensätze_vergibt_IDs_ab_1_und_ersetzt_den_Index()
        ' A stamp far in the future would make an update skip every record, so any rows found
        ' afterwards prove that the rebuild reads all of them.
        Ausführen(Daten(), "UPDATE Inventargut SET sysLastFulltext='2099-01-01 00:00:00'; UPDATE Adressen SET sysLastFulltext='2099-01-01 00:00:00';" &
                  "INSERT INTO sysOptions (Name, Username, Wert) VALUES ('sysLastFulltextRebuild', 'alle', 'alt')")
        ' Archivalien ist leer: die Zeile seines früheren Datensatzes zeigte sonst auf ein neues Wort 1.
        Ausführen(Index(), "INSERT INTO ftWorte (ID, Wort) VALUES (500, 'altwort'); INSERT INTO ftIndex (idWort, Code, Name) VALUES (500, 'IN', 'I-9'), (1, 'AR', 'R-1')")
        Using f = Starten(AccessKonfig(sOrdner))
            Klicken(f.Button2, f)
        End Using

        ' The 15 distinct words of the test records, numbered 1 to 15; altwort with ID 500 is
        ' gone.
        Assert.Equal({"1|15|15"}, Lesen(Index(), "SELECT MIN(ID), MAX(ID), COUNT(*) FROM ftWorte"))
        Assert.Equal(Indexzeilen, Lesen(Index(), IndexAbfrage))
        Assert.Equal({"sysLastFulltextRebuild"}, Lesen(Daten(), "SELECT Name FROM sysOptions"))
    End Sub

    <Fact>
    Sub Entfernen_leert_den_Index_nur_nach_Ja()
        Const Anzahl As String = "SELECT (SELECT COUNT(*) FROM ftWorte), (SELECT COUNT(*) FROM ftIndex)"
        Ausführen(Index(), "INSERT INTO ftWorte (ID, Wort) VALUES (1, 'wort'); INSERT INTO ftIndex (idWort, Code, Name) VALUES (1, 'IN', 'I-1')")
        Using f = Starten(AccessKonfig(sOrdner))
            For Each antwort In {DialogResult.No, DialogResult.Cancel}
                Entfernen(f, antwort)
                Assert.Equal({"1|1"}, Lesen(Index(), Anzahl))
            Next
            Entfernen(f, DialogResult.Yes)
            Assert.Equal({"0|0"}, Lesen(Index(), Anzahl))
        End Using
    End Sub

    <Fact>
    Sub Unbeaufsichtigt_leeren_aktualisieren_und_neu_erzeugen_nur_für_die_genannten_Codes()
        Ausführen(Index(), "INSERT INTO ftWorte (ID, Wort) VALUES (500, 'altwort'); INSERT INTO ftIndex (idWort, Code, Name) VALUES (500, 'IN', 'I-9')")

        ' After this run only the AD rows exist and ftWorte holds just their two words, so the IN
        ' row and altwort from before are gone as well.
        Programm(sOrdner, "/CLEAR /UPDATE /SILENT /CODE:AD")
        Assert.Equal(Sortiert("museum|AD|A-1", "ludwig|AD|A-1"), Lesen(Index(), IndexAbfrage))
        Assert.Equal({"2"}, Lesen(Index(), "SELECT COUNT(*) FROM ftWorte"))

        ' The code list may hold a space after the comma; with both codes the index equals a full
        ' run, and both option rows are written.
        Programm(sOrdner, "/REBUILD /SILENT /CODE:AD, IN")
        Assert.Equal(Indexzeilen, Lesen(Index(), IndexAbfrage))
        Assert.Equal(Sortiert("sysLastFulltextRebuild", "sysLastFulltextUpdate"), Lesen(Daten(), "SELECT Name FROM sysOptions"))

        ' Die Zeilen von IN behalten ihre Worte, wenn nur AD neu erzeugt wird.
        Programm(sOrdner, "/REBUILD /SILENT /CODE:AD")
        Assert.Equal(Indexzeilen, Lesen(Index(), IndexAbfrage))
    End Sub
End Class
