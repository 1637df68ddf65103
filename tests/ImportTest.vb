Imports System.IO
Imports Mono.Data.Sqlite
Imports Valvano
Imports Xunit

' The import as the program runs it: frmMain shown and IMPORTA DATI clicked, on archives made in a
' temporary folder that Ec-Menu.ini points at. EcDitte's archive is made from stubs/ArcMain.sql,
' the old one from Anagrafica.sql.
Public Class ImportTest
    Implements IDisposable

    ''' <summary>
    ''' Path.GetRandomFileName gives each test object its own folder, so the facts never share
    ''' archives; Dispose deletes it with all it holds.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly ArcMain As String = Path.Combine(Folder, "EcDitte", "ArcMain.mdb")
    Private ReadOnly Anagrafica As String = Path.Combine(Folder, "Anagrafica", "Anagrafica.mdb")

    Public Sub New()
        Directory.CreateDirectory(Path.GetDirectoryName(ArcMain))
        Directory.CreateDirectory(Path.GetDirectoryName(Anagrafica))
        ' The program's folder gets an Ec-Menu.ini whose [PERCORSI] ARCHIVI points at Folder, so
        ' IniGet returns it. OpenTable then adds "\" and builds Folder\EcDitte\ArcMain.mdb, and
        ' OleDbConnection.Open turns the backslashes into the platform's separator. Each
        ' constructor overwrites the file.
        File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Ec-Menu.ini"), "[PERCORSI]" & vbLf & "ARCHIVI=" & Folder & vbLf)
        ' Only EcDitte's archive is made here; the source archive exists only in tests that run
        ' Exec on Anagrafica, which is how MissingSourceLeavesTheArchiveUntouched gets a missing
        ' source.
        Exec(ArcMain, Beside("ArcMain.sql"))
    End Sub

    ' The text of a file copied beside the tests.
    Private Shared Function Beside(ByVal aName As String) As String
        Return File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, aName))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Opening a SqliteConnection on a missing file creates it, so Exec both makes and fills an
    ''' archive; aValues fill the "?" marks in order.
    ''' </summary>
    Private Sub Exec(ByVal aFile As String, ByVal aSQL As String, ByVal ParamArray aValues() As Object)
        Using aConn As New SqliteConnection("Data Source=" & aFile)
            aConn.Open()
            Using aCmd As New SqliteCommand(aSQL, aConn)
                For Each aValue As Object In aValues
                    aCmd.Parameters.Add(New SqliteParameter With {.Value = aValue})
                Next
                aCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' The rows of a query on EcDitte's archive, each field as text.
    Private Function Rows(ByVal aSQL As String) As List(Of String())
        Dim aRows As New List(Of String())
        Using aConn As New SqliteConnection("Data Source=" & ArcMain)
            aConn.Open()
            Using aReader As SqliteDataReader = New SqliteCommand(aSQL, aConn).ExecuteReader()
                While aReader.Read()
                    Dim aRow(aReader.FieldCount - 1) As String
                    For i As Integer = 0 To aRow.Length - 1
                        ' Convert.ToString turns DBNull into "", which is why expected rows show
                        ' empty parts, as in "4102 41 Neri Anna Geom.  " with no phone and no last
                        ' field.
                        aRow(i) = Convert.ToString(aReader.GetValue(i))
                    Next
                    aRows.Add(aRow)
                End While
            End Using
        End Using
        Return aRows
    End Function

    ' Shows frmMain, clicks IMPORTA DATI and gives the texts of the messages it showed.
    Private Function Import() As List(Of String)
        ' Shown is shared, so it is cleared before each run, and NoBox keeps MessageBox from
        ' blocking the test.
        EcMsg.NoBox = True
        EcMsg.Shown.Clear()
        Dim aForm As New frmMain
        aForm.Show()
        ' PerformClick runs the whole import before returning, so Shown is complete when it is
        ' returned.
        CType(aForm.Controls("cmdOK"), Button).PerformClick()
        Return EcMsg.Shown
    End Function

    Private Shared Function Summary(ByVal aDitte As Integer, ByVal aOperatori As Integer) As String
        ' The text, vbCr breaks included, must match the form's message exactly.
        Return "Importazione terminata, inseriti:" & vbCr & aDitte & " Ditte" & vbCr & aOperatori & " Operatori"
    End Function

    <Fact>
    Public Sub ImportsCompaniesStaffAndLonePersonsAfterTheLastKey()
        Exec(ArcMain, "INSERT INTO Main (IDDitta, ragioneSociale) VALUES (40, 'Ditta esistente')")
        Exec(Anagrafica, Beside("Anagrafica.sql"))

        ' Four companies (three from the source plus "Ditta NUOVA per Operatori individuali") and
        ' four operators.
        Assert.Equal({Summary(4, 4)}, Import())

        Dim aMain As List(Of String()) = Rows("SELECT IDDitta, ragioneSociale, localitaIscrizione, numeroIscrizione FROM Main ORDER BY IDDitta")
        ' The keys go on after the highest one already there: 40 is taken, so the new companies
        ' get 41 to 44.
        Assert.Equal({"40", "41", "42", "43", "44"}, aMain.ConvertAll(Function(r) r(0)))
        Assert.Equal({"Ditta esistente", "Rossi Impianti", "Bianchi Srl", "Ditta NUOVA per Operatori individuali", "Verdi Snc"}, aMain.ConvertAll(Function(r) r(1)))
        Assert.Equal({"Bergamo", "ART-1"}, aMain(1).Skip(2))
        Assert.Equal({"Brescia", "BS-2"}, aMain(2).Skip(2))
        Dim aMain1 As List(Of String()) = Rows("SELECT IDOperatore, IDDitta, cognome, nome, titolo, telefono FROM Main1 ORDER BY IDOperatore")
        ' An operator's key is the company key times 100 plus its place: company 41's first two
        ' are 4101 and 4102.
        Assert.Equal({"4101 41 Rossi Mario Ing. 035 333 333 1", "4102 41 Neri Anna Geom.  ", "4201 42 Gialli Luca  030 444 ", "4301 43 Blu Carla Ing.  333 4"}, aMain1.ConvertAll(Function(r) String.Join(" ", r)))
    End Sub

    <Fact>
    Public Sub NumbersFromOneCapsStaffAt99AndReportsAFailedInsert()
        ' Main is empty; an operator key that is already taken makes the first insert fail.
        Exec(ArcMain, "INSERT INTO Main1 (IDOperatore, cognome) VALUES (101, 'Orfano')")
        ' Person 4 is removed, so no one is left without a company. Persons 101 to 200 are then
        ' added and tied to company 3 through tabPersonaleDitte.
        Exec(Anagrafica, Beside("Anagrafica.sql") & "DELETE FROM tabAnagrafica WHERE IDPersona = 4;")
        For i As Integer = 101 To 200
            Exec(Anagrafica, "INSERT INTO tabAnagrafica (IDPersona, cognome) VALUES (?, ?); INSERT INTO tabPersonaleDitte VALUES (3, ?, 1)", i, "Persona" & i, i)
        Next

        Dim aShown As List(Of String) = Import()

        ' The first message comes because company 1's first key, 1 × 100 + 1 = 101, already
        ' belongs to Orfano. The second comes because company 3 is full once it reaches 399.
        Assert.Equal(3, aShown.Count)
        Assert.StartsWith("Errore inserimento operatore - ", aShown(0))
        Assert.StartsWith("Superato num. max (99) operatori per ditta - Persona", aShown(1))
        Assert.Equal(Summary(3, 102), aShown(2))
        ' No "Ditta NUOVA": every person has a company.
        Assert.Equal({"1", "2", "3"}, Rows("SELECT IDDitta FROM Main ORDER BY IDDitta").ConvertAll(Function(r) r(0)))
        ' MIN 101 with cognome Orfano shows the old row was kept, and MAX 399 shows company 3
        ' stopped at its 99th operator.
        Assert.Equal({"102", "101", "399", "Orfano"}, Rows("SELECT COUNT(*), MIN(IDOperatore), MAX(IDOperatore), (SELECT cognome FROM Main1 WHERE IDOperatore = 101) FROM Main1")(0))
    End Sub

    <Fact>
    Public Sub MissingSourceLeavesTheArchiveUntouched()
        Exec(ArcMain, "INSERT INTO Main (IDDitta, ragioneSociale) VALUES (40, 'Ditta esistente')")

        ' Even with no source, the summary is still shown, with zero counts.
        Assert.Equal({"Archivio da cui importare non trovato:" & vbCr & Folder & "\Anagrafica\Anagrafica.mdb", Summary(0, 0)}, Import())
        Assert.Equal({"40"}, Rows("SELECT IDDitta FROM Main").ConvertAll(Function(r) r(0)))
        Assert.Empty(Rows("SELECT * FROM Main1"))
    End Sub

End Class
