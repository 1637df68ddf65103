' Stand-in for EcArch, the maker's archive library, which is not to be had here: only what
' EcAnagCnv calls. An archive of EcDitte is the file ARCHIVI\EcDitte\<archive>.mdb (ARCHIVI from
' Ec-Menu's settings), a table is named as its eArcTable member, and field n of a record is the
' table's n-th column.
Imports Valvano

Namespace EcArch

    Public Class EcDataLoad
    End Class

    Public Class EcDitte
        Public Enum eArcDB
            ArcMain
        End Enum

        Public Enum eArcTable
            Main
            Main1
        End Enum

        Public Enum eArcType
            Dato
        End Enum
    End Class

    Public Module modArchivi
        ' The first record found by FiltraDati, field index to value; Nothing when none.
        Public CurrentRecord As Collections.Hashtable

        ' Opens the archive and gives the names of the table's fields, Nothing when it won't open.
        Private Function OpenTable(ByVal aDB As EcDitte.eArcDB, ByVal aTable As EcDitte.eArcTable, ByVal aConnDB As OleDb.OleDbConnection) As String()
            Dim aPath As String = EcSystem.AddSlash(EcSystem.IniGet("Ec-Menu", "PERCORSI", "ARCHIVI", "")) & "EcDitte\" & aDB.ToString() & ".mdb"
            Dim aReader As OleDb.OleDbDataReader
            Dim aErrMsg As String = ""
            If EcDataObj.EcDatabase(aConnDB, "Microsoft.ACE.OLEDB.12.0", aPath, "", "", aErrMsg) = EcDataObj.eDataErr.Err Then Return Nothing
            aReader = New OleDb.OleDbCommand("SELECT * FROM " & aTable.ToString() & " WHERE 1 = 0", aConnDB).ExecuteReader()
            Dim aFields(aReader.FieldCount - 1) As String
            For i As Integer = 0 To aFields.Length - 1
                aFields(i) = aReader.GetName(i)
            Next
            aReader.Close()
            Return aFields
        End Function

        ' "@n@" in aFilter and aOrder stands for the name of field n.
        Public Sub FiltraDati(ByVal aDB As EcDitte.eArcDB, ByVal aTable As EcDitte.eArcTable, ByVal aType As EcDitte.eArcType, ByVal aFilter As String, ByVal aOrder As String)
            Dim aConnDB As New OleDb.OleDbConnection
            Dim aReader As OleDb.OleDbDataReader = Nothing
            Dim aFields() As String = OpenTable(aDB, aTable, aConnDB)
            Dim aErrMsg As String = ""
            CurrentRecord = Nothing
            If aFields IsNot Nothing Then
                Dim aSQL As String = "SELECT * FROM " & aTable.ToString()
                For i As Integer = 0 To aFields.Length - 1
                    aFilter = aFilter.Replace("@" & i & "@", aFields(i))
                    aOrder = aOrder.Replace("@" & i & "@", aFields(i))
                Next
                If aFilter <> "" Then aSQL &= " WHERE " & aFilter
                If aOrder <> "" Then aSQL &= " ORDER BY " & aOrder
                If EcDataObj.EcForwardOnly(aReader, aSQL, aConnDB, aErrMsg) = EcDataObj.eDataErr.NoErr AndAlso aReader.Read() Then
                    CurrentRecord = New Collections.Hashtable
                    For i As Integer = 0 To aFields.Length - 1
                        CurrentRecord.Add(i, aReader(i))
                    Next
                End If
            End If
            EcDataObj.EcObjClose(aReader)
            EcDataObj.EcObjClose(aConnDB)
        End Sub

        ' True when the record (field index to value) is stored.
        Public Function InsertDato(ByVal aDB As EcDitte.eArcDB, ByVal aTable As EcDitte.eArcTable, ByVal aRecord As Collections.Hashtable) As Boolean
            Dim aConnDB As New OleDb.OleDbConnection
            Try
                Dim aFields() As String = OpenTable(aDB, aTable, aConnDB)
                Dim aKeys(aRecord.Count - 1) As Integer
                If aFields Is Nothing Then Return False
                aRecord.Keys.CopyTo(aKeys, 0)
                Dim aCmd As New OleDb.OleDbCommand("INSERT INTO " & aTable.ToString() & " (" & String.Join(", ", Array.ConvertAll(aKeys, Function(k) aFields(k))) & ") VALUES (" & String.Join(", ", Array.ConvertAll(aKeys, Function(k) "?")) & ")", aConnDB)
                For Each aKey As Integer In aKeys
                    aCmd.Parameters.AddWithValue("@" & aKey, aRecord(aKey))
                Next
                Return aCmd.ExecuteNonQuery() = 1
            Catch ex As Exception
                Return False
            Finally
                EcDataObj.EcObjClose(aConnDB)
            End Try
        End Function
    End Module

End Namespace
