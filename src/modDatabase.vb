' Reads data-access settings from an INI-style config file, decrypts the stored secrets, and
' builds one shared OLE DB connection in dbConn, either to the Access file frdaten.mdb or to SQL
' Server through SQLOleDB. Connect must run first, because it fills the global settings and calls
' OpenConnection. GetOption, GetTableName and getTableOwner then open dbConn on demand and read
' the schema to qualify table names with their owner. The remaining routines are independent
' string, URL, file and quoting helpers.
Imports System.IO
Imports System.Data.OleDb

Module modDatabase
    ''' <summary>
    ''' Connect fills these from the config file, and OpenConnection picks the Access branch only
    ''' when glbDatenanbindung contains "Access".
    ''' </summary>
    Public glbDatenanbindung, glbDatenconnect, glbDatenpfad As String
    Public glbDatabasePassword As String
    Public glbConnectionString As String
    Public glbConfigFile As String
    Declare Function LockWindowUpdate Lib "user32.dll" (ByVal hWndLock As IntPtr) As Boolean

    ''' <summary>
    ''' Connect resets this to Nothing and OpenConnection sets it, so it stays Nothing when no
    ''' config file or Access file is found or the provider string is rejected.
    ''' </summary>
    Public dbConn As System.Data.Common.DbConnection
#If Not STUBS Then
    ''' <summary>
    ''' Returns the number of characters copied into lpReturnedString, not counting the terminator,
    ''' and 0 when the key is absent.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpSchlüsselName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
#End If
    Public glbPWD, glbUID, glbServer, glbDatabase As String
    Public glbTrustedConnection As Boolean
    Public Const glbProvider As String = "Microsoft.ACE.OLEDB.12.0"
    Public IsODBC As Boolean
    Public Sub Main()
        Application.Run(New Form1)
    End Sub

    Public Function GetOption(ByVal sName As String)
        Dim tblOwner As String
        Dim tbl As String = "sysOptions"
        Dim cmd As OleDbCommand

        If dbConn Is Nothing Then
            Return ""
        End If

        tblOwner = getTableOwner(tbl)

        If tblOwner <> "" Then
            tbl = tblOwner & "." & tbl
        End If

        If dbConn.State <> ConnectionState.Open Then dbConn.Open()
        cmd = New OleDbCommand("Select Wert FROM " & tbl & " WHERE Name = ?", dbConn)
        ' OLE DB binds "?" placeholders by position, so the parameter name does not matter, and a
        ' Nothing sName is sent as "".
        cmd.Parameters.AddWithValue("@Name", If(sName, ""))
        Return cmd.ExecuteScalar & "" 'Kein Eintrag ergibt ""
    End Function

    ''' <summary>
    ''' Doubles single quotes for use inside a SQL string literal, for example "O'Neil" becomes
    ''' "O''Neil".
    ''' </summary>
    Public Function Escape(ByVal sIn As String) As String
        Return sIn.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Finds Key case-insensitively in a "key=value;" list and returns the value in its original
    ''' case, or "" if the key is missing. Example: sIn "Server=abc;UID=x" with Key "UID" gives s
    ''' ";SERVER=ABC;UID=X;", i = 11 and j = 17. The leading ";" shifts indexes by one, so
    ''' Substring(15, 1) on sIn returns "x".
    ''' </summary>
    Public Function GetValueFromString(ByVal sIn As String, ByVal Key As String) As String
        Dim i, j As Int32
        Dim s As String


        s = ";" & sIn.ToUpper & ";"
        ' The leading ";" makes the search match whole keys only, so "DSN" does not match inside
        ' "XDSN=".
        i = s.IndexOf(";" & Key.ToUpper & "=")

        If i >= 0 Then
            j = s.IndexOf(";", i + 1)
            If j >= 0 Then
                s = sIn.Substring(i + Key.Length + 1, j - i - Key.Length - 2)
            Else
                s = ""
            End If
        Else
            s = ""
        End If
        Return s
    End Function
    Public Sub OpenConnection()
        Dim s As String
        Dim o1, o2 As String
        Dim h As Microsoft.Win32.RegistryKey
        Dim Server, DB As String
        Dim istTrustedConnection As Boolean = False
        Server = ""
        DB = ""
        Dim PWD, UID As String
        PWD = ""
        UID = ""

        If glbDatenanbindung.Contains("Access") Then
            If glbDatenpfad.EndsWith("\") = False Then
                glbDatenpfad = glbDatenpfad & "\"
            End If
            ' dbConn is only created when the file exists, and IsODBC is set to False in either
            ' case.
            If FileIO.FileSystem.FileExists(glbDatenpfad & "frdaten.mdb") Then
                glbConnectionString = "Provider=" & glbProvider & ";Data Source=" & glbDatenpfad & "frdaten.mdb"
                If glbDatabasePassword <> "" Then
                    glbConnectionString = glbConnectionString & ";Jet OLEDB:Database Password=" & glbDatabasePassword
                End If
                dbConn = New OleDb.OleDbConnection(glbConnectionString)
            End If
            IsODBC = False
        Else

            ' Values given explicitly in the decrypted connect string take precedence over the
            ' DSN's registry values, which only fill the fields still empty.
            glbConnectionString = Crypto.DecryptODBC(glbDatenconnect)
            Server = GetValueFromString(glbConnectionString, "Server")
            o1 = GetValueFromString(glbConnectionString, "Trusted_Connection")
            If o1 <> "" Then
                ' Any non-empty Trusted_Connection value turns on integrated security.
                istTrustedConnection = True
            End If
            DB = GetValueFromString(glbConnectionString, "Database")
            PWD = GetValueFromString(glbConnectionString, "PWD")
            UID = GetValueFromString(glbConnectionString, "UID")

            o1 = GetValueFromString(glbConnectionString, "DSN")
            If o1 <> "" Then
                ' The DSN is looked up first in the machine-wide ODBC entries and then in the
                ' current user's.
                h = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\ODBC\ODBC.INI\" & o1)
                If h Is Nothing Then
                    h = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\ODBC\ODBC.INI\" & o1)
                End If
                If Not h Is Nothing Then
                    If Server = "" Then
                        Server = h.GetValue("Server", "")
                    End If

                    o2 = h.GetValue("Trusted_Connection", "")
                    If Not istTrustedConnection Then istTrustedConnection = (o2 <> "")
                    If PWD = "" Then
                        ' GetValue without a default yields Nothing for a missing value, and in VB
                        ' a Nothing string compares equal to "", so the later checks skip it.
                        PWD = h.GetValue("PWD")
                    End If
                    If UID = "" Then
                        UID = h.GetValue("UID")
                    End If
                    h.Close()
                End If
            End If

            s = "Provider=SQLOleDB;"
            If Server <> "" Then
                s = s & "Data Source=" & Server & ";"
            End If
            If istTrustedConnection = True Then
                s = s & "Integrated Security=SSPI;"
            End If
            If DB <> "" Then
                s = s & "Initial Catalog=" & DB & ";"
            End If
            If PWD <> "" Then
                s = s & "Password=" & PWD & ";"
            End If
            If UID <> "" Then
                s = s & "User Id=" & UID & ";"
            End If

            glbServer = Server
            glbDatabase = DB
            glbTrustedConnection = istTrustedConnection
            glbPWD = PWD
            glbUID = UID

            ' A malformed provider string throws here. The error is only shown, and
            ' glbConnectionString and IsODBC are still updated below.
            Try
                dbConn = New OleDbConnection(s)
            Catch ex As Exception
                MsgBox("Die Datenbank konnte nicht geöffnet werden!" & vbNewLine & "Fehler: " & ex.Message)
            End Try
            glbConnectionString = s
            IsODBC = True
        End If
    End Sub

    ''' <summary>
    ''' Keeps ASCII letters and digits, turns a space into "+" or "%20", and hex-encodes everything
    ''' else, padded to two digits. Example: "a b!" gives "a%20b%21". An empty or Nothing input
    ''' gives "".
    ''' </summary>
    Public Function URLEncode(ByVal StringToEncode As String, Optional ByVal UsePlusRatherThanHexForSpace As Boolean = False) As String
        Dim TempAns As String
        Dim CurChr As Integer

        CurChr = 1
        TempAns = ""
        Do Until CurChr - 1 = Len(StringToEncode)

            Select Case Asc(Mid(StringToEncode, CurChr, 1))
                Case 48 To 57, 65 To 90, 97 To 122
                    TempAns = TempAns & Mid(StringToEncode, CurChr, 1)
                Case 32
                    If UsePlusRatherThanHexForSpace = True Then
                        TempAns = TempAns & "+"
                    Else
                        TempAns = TempAns & "%" & Hex(32)
                    End If
                Case Else
                    TempAns = TempAns & "%" & _
                            Hex(Asc(Mid(StringToEncode, _
                            CurChr, 1))).PadLeft(2, "0"c)
            End Select

            CurChr = CurChr + 1
        Loop

        URLEncode = TempAns
    End Function

    Public Function URLDecode(ByVal StringToDecode As String) As String
        Dim TempAns As String
        Dim CurChr As Integer

        CurChr = 1
        TempAns = ""
        ' ">=": a "%" among the last two characters moves CurChr past the end.
        Do Until CurChr - 1 >= Len(StringToDecode)

            ' "+" becomes a space, and "%" is followed by two hex digits read through Val, so
            ' "a%41+b" decodes to "aA b".
            Select Case Mid(StringToDecode, CurChr, 1)
                Case "+"
                    TempAns = TempAns & " "

                Case "%"
                    TempAns = TempAns & _
                            Chr(Val("&h" & _
                            Mid(StringToDecode, CurChr + 1, 2)))
                    ' Skips the two hex digits just consumed; the increment below then moves past
                    ' the "%".
                    CurChr = CurChr + 2

                Case Else
                    TempAns = TempAns & Mid(StringToDecode, CurChr, 1)
            End Select

            CurChr = CurChr + 1
        Loop

        URLDecode = TempAns
    End Function
    ''' <summary>
    ''' Prefixes tbl with its owner and a dot when getTableOwner finds one, for example
    ''' "dbo.sysOptions"; otherwise it returns tbl unchanged.
    ''' </summary>
    Public Function GetTableName(ByVal tbl As String)
        Dim tblOwner As String

        tblOwner = getTableOwner(tbl)

        If tblOwner > "" Then
            Return tblOwner & "." & tbl
        Else
            Return tbl
        End If
    End Function

    Public Function getTableOwner(ByVal tblName As String)
        Dim dt As DataTable
        Dim i As Integer
        Dim s As String = ""

        If dbConn.State <> ConnectionState.Open Then dbConn.Open()
        ' In the OLE DB "Tables" schema, column 1 is the table schema and column 2 the table name.
        dt = dbConn.GetSchema("Tables")

        For i = 0 To dt.Rows.Count - 1
            If dt.Rows(i)(2) = tblName Then
                s = dt.Rows(i)(1).ToString
                ' Owners such as domain accounts contain a backslash, so they are bracketed to
                ' stay valid in a dotted SQL name. The first matching row wins.
                If s.Contains("\") Then
                    s = "[" & s & "]"
                End If
                Exit For
            End If
        Next
        Return s
    End Function

    Public Sub WriteToFile(ByVal FileName As String, ByVal Inhalt As String, ByVal fAppend As Boolean)
        Dim objWrite As TextWriter

        ' fAppend chooses between appending and overwriting. The writer uses UTF-8 encoding.
        objWrite = New StreamWriter(FileName, fAppend, System.Text.Encoding.UTF8)
        objWrite.Write(Inhalt)
        objWrite.Close()
    End Sub

    Public Sub Connect()
        Dim i As Integer
        Dim Sect As String
        Dim sConfigFile As String

        ' Cleared first so that a missing config file or a failed open leaves no stale connection
        ' behind.
        dbConn = Nothing
        If glbConfigFile = "" Then
            ' With no explicit glbConfigFile, it uses frprog.mdb.config in the executable's
            ' directory.
            sConfigFile = Application.ExecutablePath
            sConfigFile = sConfigFile.Substring(0, sConfigFile.LastIndexOf(Path.DirectorySeparatorChar))
            sConfigFile = sConfigFile & "\frprog.mdb.config"
        Else
            sConfigFile = glbConfigFile
        End If

        If FileIO.FileSystem.FileExists(sConfigFile) Then
            ' The 160-character buffer caps each value read at 159 characters; a key that is
            ' missing leaves its global unchanged.
            Sect = Space(160)
            i = GetPrivateProfileString("Einstellungen", "Datenanbindung", "", Sect, Len(Sect), sConfigFile)
            If i > 0 Then glbDatenanbindung = Sect.Substring(0, i)
            i = GetPrivateProfileString("Einstellungen", "Datenconnect", "", Sect, Len(Sect), sConfigFile)
            If i > 0 Then glbDatenconnect = Sect.Substring(0, i)
            i = GetPrivateProfileString("Einstellungen", "Datenpfad", "", Sect, Len(Sect), sConfigFile)
            If i > 0 Then glbDatenpfad = Sect.Substring(0, i)
            i = GetPrivateProfileString("Einstellungen", "Database Password", "", Sect, Len(Sect), sConfigFile)
            If i > 0 Then glbDatabasePassword = Sect.Substring(0, i).Trim
            ' The password is passed through DecryptINI even when the file does not supply one, so
            ' an earlier value is decrypted again.
            glbDatabasePassword = Crypto.DecryptINI(glbDatabasePassword, "INI_KEY_PLACEHOLDER")
            OpenConnection()
        End If

    End Sub
End Module
