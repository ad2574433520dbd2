' Stand-in for the ACE text driver that the loaders reach through OleDb (outside code for Windows
' only; Mono's System.Data.OleDb is not implemented). It reads a delimited text file as the driver
' does: the connection's Data Source folder is the database, a file in it the table, and the
' table's section of Schema.ini in that folder gives the layout. Every column is text.
Imports System.Data
Imports System.Data.Common
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace OleDb
    Public Class OleDbConnection
        Friend ReadOnly Folder As String

        Public Sub New(ByVal ConnectionString As String)
            Folder = New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}.Item("Data Source").ToString
        End Sub

        Public Sub Open()
            If Not Directory.Exists(Folder) Then Throw New DirectoryNotFoundException(Folder)
        End Sub

        ' The connection holds no open file, so there is nothing to close.
        Public Sub Close()
        End Sub

        Public Sub Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Friend ReadOnly CommandText As String
        Friend ReadOnly Connection As OleDbConnection

        Public Sub New(ByVal Sql As String, ByVal _Connection As OleDbConnection)
            CommandText = Sql
            Connection = _Connection
        End Sub

        Public Sub Dispose()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly Polecenie As OleDbCommand

        Public Sub New(ByVal _Polecenie As OleDbCommand)
            Polecenie = _Polecenie
        End Sub

        Public Sub Dispose()
        End Sub

        ''' <summary>
        ''' Reads "SELECT [TOP n] * FROM [file]": the columns ColN= of the file's Schema.ini section,
        ''' its delimiter (Format=Delimited(x)), ColNameHeader and CharacterSet (a code page, by
        ''' default Windows-1250, the driver's default on Polish Windows). A field missing from a
        ''' line is null; empty lines are skipped.
        ''' </summary>
        Public Function Fill(ByVal Tabela As DataTable) As Integer
            Dim _Sql = Polecenie.CommandText
            Dim _Plik = Regex.Match(_Sql, "FROM\s+\[(.+?)\]", RegexOptions.IgnoreCase).Groups(1).Value
            Dim _Top = Regex.Match(_Sql, "\bTOP\s+(\d+)", RegexOptions.IgnoreCase)
            Dim _Folder = Polecenie.Connection.Folder

            Dim _Schema As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim _Sekcja = False
            For Each _Linia In File.ReadAllLines(Path.Combine(_Folder, "Schema.ini"))
                If _Linia.StartsWith("[") Then
                    _Sekcja = String.Equals(_Linia.Trim, "[" & _Plik & "]", StringComparison.OrdinalIgnoreCase)
                ElseIf _Sekcja AndAlso _Linia.Contains("=") Then
                    _Schema(_Linia.Substring(0, _Linia.IndexOf("=")).Trim) = _Linia.Substring(_Linia.IndexOf("=") + 1).Trim
                End If
            Next

            Dim n = 1
            While _Schema.ContainsKey("Col" & n)
                Dim _Nazwa = _Schema("Col" & n).Split(" "c)(0)
                Tabela.Columns.Add(If(Tabela.Columns.Contains(_Nazwa), "F" & n, _Nazwa), GetType(String))
                n += 1
            End While

            Dim _Separator = ","
            Dim _Format = Regex.Match(If(_Schema.ContainsKey("Format"), _Schema("Format"), ""), "Delimited\((.)\)")
            If _Format.Success Then _Separator = _Format.Groups(1).Value
            Dim _Kodowanie = Encoding.GetEncoding(If(_Schema.ContainsKey("CharacterSet"), CInt(_Schema("CharacterSet")), 1250))

            Dim _Linie As IEnumerable(Of String) = File.ReadAllLines(Path.Combine(_Folder, _Plik), _Kodowanie)
            If _Schema.ContainsKey("ColNameHeader") AndAlso CBool(_Schema("ColNameHeader")) Then _Linie = _Linie.Skip(1)
            _Linie = _Linie.Where(Function(l) l <> "")
            If _Top.Success Then _Linie = _Linie.Take(CInt(_Top.Groups(1).Value))

            For Each _Linia In _Linie
                Dim _Pola = _Linia.Split(_Separator)
                Dim _Wiersz = Tabela.NewRow()
                For i = 0 To Math.Min(_Pola.Length, Tabela.Columns.Count) - 1
                    _Wiersz(i) = _Pola(i)
                Next
                Tabela.Rows.Add(_Wiersz)
            Next
            Return Tabela.Rows.Count
        End Function
    End Class
End Namespace
