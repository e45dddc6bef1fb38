Imports Microsoft.Win32

''' <summary>
''' Aktualisieren, Neu erzeugen, Entfernen und DSN auf dem SQL-Server-Weg: PostgreSQL aus .ci/postgres, SqlBulkCopy aus stubs/SqlBulkCopy.vb.
''' </summary>
Public Class SqlServerTests
    ' Datenconnect "Server=localhost;Database=frdaten;UID=frvolltext;PWD=frvolltext", verschlüsselt.
    Const SqlServerKonfig As String = "[Einstellungen]" & vbLf & "Datenanbindung=SQL Server" & vbLf &
        "Datenconnect=oa/V+eRILZ8YKsRjLA1cQwVs03JjGxPY/xj4FtEo19kHvtP3apbRaV9NeXeXVYrCQtP13i9qnml7QZw0Th/zIA==" & vbLf

    ''' <summary>
    ''' The PostgreSQL database is shared by all tests, so each new instance empties every table it
    ''' uses and inserts the same records again.
    ''' </summary>
    Sub New()
        Ausführen(Postgres(), "DELETE FROM sysOptions; DELETE FROM ftWorte; DELETE FROM ftIndex; DELETE FROM ftFelder; DELETE FROM ftStoppwort;" &
                  "DELETE FROM Schlagwortkreuzkatalog; DELETE FROM Systematiken; DELETE FROM Inventargut; DELETE FROM Adressen;" & Datensätze)
    End Sub

    <Fact>
    Sub Aktualisieren_und_Neu_erzeugen_schreiben_über_SqlBulkCopy()
        Using f = Starten(SqlServerKonfig)
            Klicken(f.Button1, f)
            ' The first update writes the same index rows as on the Access side.
            Assert.Equal(Indexzeilen, Lesen(Postgres(), IndexAbfrage))
            Dim aVorher = Lesen(Postgres(), "SELECT Wort, ID FROM ftWorte")

            Ausführen(Postgres(), "UPDATE Inventargut SET Titel='Bronze Spiegelglas', sysLastChange=@p0 WHERE Name='I-2';" &
                      "DELETE FROM Adressen", Now.AddMonths(1))
            Klicken(f.Button1, f)
            ' Without the extra NULL word of the Access test, the new word spiegelglas gets 16,
            ' one above the 15 words of the first run.
            Assert.Equal(Sortiert(aVorher.Concat({"spiegelglas|16"}).ToArray), Lesen(Postgres(), "SELECT Wort, ID FROM ftWorte"))
            Assert.Equal(Sortiert(Indexzeilen.Where(Function(z) z.EndsWith("|I-1")).Concat({"bronze|IN|I-2", "spiegelglas|IN|I-2", "fundort|IN|I-2", "köln|IN|I-2"}).ToArray),
                         Lesen(Postgres(), IndexAbfrage))

            Klicken(f.Button2, f)
            ' 13 words remain after the rebuild: the nine of I-1 and the four of I-2, now without
            ' spiegel, and none from the deleted Adressen record.
            Assert.Equal({"1|13|13"}, Lesen(Postgres(), "SELECT MIN(ID), MAX(ID), COUNT(*) FROM ftWorte"))
            Assert.Equal(Sortiert("sysLastFulltextRebuild", "sysLastFulltextUpdate"), Lesen(Postgres(), "SELECT Name FROM sysOptions"))
        End Using
    End Sub

    <Fact>
    Sub Entfernen_leert_den_Index_mit_TRUNCATE()
        Ausführen(Postgres(), "INSERT INTO ftWorte (ID, Wort) VALUES (1, 'wort'); INSERT INTO ftIndex (idWort, Code, Name) VALUES (1, 'IN', 'I-1')")
        Using f = Starten(SqlServerKonfig)
            Entfernen(f, DialogResult.Yes)
        End Using
        ' Both tables are empty after the answer Yes.
        Assert.Equal({"0|0"}, Lesen(Postgres(), "SELECT (SELECT COUNT(*) FROM ftWorte), (SELECT COUNT(*) FROM ftIndex)"))
    End Sub

    <Fact>
    Sub DSN_ergänzt_fehlende_Werte_aus_der_Registry()
        ' A DSN entry under the current user's ODBC key, with a UID that differs from the one in
        ' the connect string.
        Using h = Registry.CurrentUser.CreateSubKey("Software\ODBC\ODBC.INI\frTest")
            h.SetValue("Server", "localhost")
            h.SetValue("UID", "ausRegistry")
            h.SetValue("PWD", "frvolltext")
        End Using
        ' Datenconnect "DSN=frTest;Database=frdaten;UID=imString", verschlüsselt.
        Starten(SqlServerKonfig.Replace("oa/V+eRILZ8YKsRjLA1cQwVs03JjGxPY/xj4FtEo19kHvtP3apbRaV9NeXeXVYrCQtP13i9qnml7QZw0Th/zIA==",
                                        "b6+kg7EyjWeh5vBUxjGzD1nd2S8j+CXlDa4Ltbha2WV1el5V9MGayYkusk8Gw6c7")).Dispose()

        ' Server and PWD come from the DSN entry, while the UID written in the connect string wins
        ' over the registry's ausRegistry; this assertion also fixes the key order.
        Assert.Equal("Provider=SQLOleDB;Data Source=localhost;Initial Catalog=frdaten;Password=frvolltext;User Id=imString;", glbConnectionString)
        Assert.Equal({"localhost", "frdaten", "frvolltext", "imString"}, {glbServer, glbDatabase, glbPWD, glbUID})
    End Sub
End Class
