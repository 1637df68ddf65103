' Stand-in for Valvano, the maker's general library, which is not to be had here: only what
' EcAnagCnv calls.

Namespace Valvano

    Public Module EcSystem
        ' The value of aKey in [aSection] of aFile.ini, in the program's folder; aDefault when absent.
        Public Function IniGet(ByVal aFile As String, ByVal aSection As String, ByVal aKey As String, ByVal aDefault As String) As String
            Dim aPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, aFile & ".ini")
            Dim aInSection As Boolean = False
            If Not IO.File.Exists(aPath) Then Return aDefault
            For Each aLine As String In IO.File.ReadAllLines(aPath)
                aLine = aLine.Trim()
                If aLine.StartsWith("[") Then
                    aInSection = String.Equals(aLine, "[" & aSection & "]", StringComparison.OrdinalIgnoreCase)
                ElseIf aInSection AndAlso aLine.Contains("=") AndAlso String.Equals(aLine.Split("="c)(0).Trim(), aKey, StringComparison.OrdinalIgnoreCase) Then
                    Return aLine.Substring(aLine.IndexOf("="c) + 1).Trim()
                End If
            Next
            Return aDefault
        End Function

        Public Function AddSlash(ByVal aPath As String) As String
            If aPath.EndsWith("\") Then Return aPath
            Return aPath & "\"
        End Function

        Public Function ExistFile(ByVal aPath As String) As Boolean
            Return IO.File.Exists(aPath.Replace("\"c, IO.Path.DirectorySeparatorChar))
        End Function
    End Module

    Public Class EcMsg
        ' The texts shown so far, and a switch that only a test sets, to skip the box itself.
        Public Shared Shown As New List(Of String)
        Public Shared NoBox As Boolean = False

        Public Property MsgTitle As String = ""

        ' aType "!" warns, "x" tells an error, "i" informs.
        Public Sub Message(ByVal aText As String, ByVal aType As String, ByVal aExtra As String)
            Dim aIcon As MessageBoxIcon = MessageBoxIcon.None
            Shown.Add(aText)
            If NoBox Then Return
            Select Case aType
                Case "!" : aIcon = MessageBoxIcon.Exclamation
                Case "x" : aIcon = MessageBoxIcon.Error
                Case "i" : aIcon = MessageBoxIcon.Information
            End Select
            MessageBox.Show(aText, MsgTitle, MessageBoxButtons.OK, aIcon)
        End Sub
    End Class

    Public Module EcBase
        Public Function NullDef(ByVal aValue As Object, ByVal aDefault As Object) As Object
            If aValue Is Nothing OrElse IsDBNull(aValue) Then Return aDefault
            Return aValue
        End Function
    End Module

    Public Module EcDataObj
        Public Enum eDataErr
            NoErr
            Err
            NoDato
        End Enum

        Public Function EcDatabase(ByVal aConnDB As OleDb.OleDbConnection, ByVal aProvider As String, ByVal aPath As String, ByVal aUser As String, ByVal aPassword As String, ByRef aErrMsg As String) As eDataErr
            Try
                aConnDB.ConnectionString = "Provider=" & aProvider & ";Data Source=" & aPath & ";User Id=" & aUser & ";Jet OLEDB:Database Password=" & aPassword
                aConnDB.Open()
                Return eDataErr.NoErr
            Catch ex As Exception
                aErrMsg = ex.Message
                Return eDataErr.Err
            End Try
        End Function

        ' NoErr with aReader open before its first row, NoDato when the query gives no row.
        Public Function EcForwardOnly(ByRef aReader As OleDb.OleDbDataReader, ByVal aSQL As String, ByVal aConnDB As OleDb.OleDbConnection, ByRef aErrMsg As String) As eDataErr
            Try
                aReader = New OleDb.OleDbCommand(aSQL, aConnDB).ExecuteReader()
                If aReader.HasRows Then Return eDataErr.NoErr
                Return eDataErr.NoDato
            Catch ex As Exception
                aErrMsg = ex.Message
                Return eDataErr.Err
            End Try
        End Function

        ' Closes a reader or a connection; Nothing is let be.
        Public Sub EcObjClose(ByVal aObj As Object)
            If aObj IsNot Nothing Then aObj.Close()
        End Sub
    End Module

End Namespace
