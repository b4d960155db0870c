Imports System.Text.RegularExpressions

' The window's default instance and GlobalMethods' module fields are shared by the whole run.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A destination database of its own on the SQL Server stand-in, made from ConversionStorage/Schema.sql
''' and tests/data/lookups.sql, with the window's fields pointing at it as a user fills them in.
''' </summary>
Public Class TestDb
    Public Shared ReadOnly Root As String = FindRoot()
    Public Shared ReadOnly Data As String = Path.Combine(Root, "tests", "data")
    Public ReadOnly Name As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 12)
    Public ReadOnly Resources As String = Path.Combine(Path.GetTempPath(), Name, "resources")

    Public Sub New()
        Run(File.ReadAllText(Path.Combine(Root, "ConversionStorage", "Schema.sql")))
        RunFile("lookups.sql")
        Directory.CreateDirectory(Resources)
        Execute("UPDATE Options SET OptionValue = @p0 WHERE OptionKey = 'resource_path'", Resources)
        Window.txtDestSql.Text = "localhost"
        Window.txtDestDatabase.Text = Name
        Window.txtSharedServer.Text = "localhost"
        Window.lstLog.Items.Clear()
        Window.Show()
    End Sub

    ''' <summary>The program's own window, the default instance that its code reads its fields from.</summary>
    Public Shared ReadOnly Property Window As frmMain
        Get
            Return ZalteFen.My.MyProject.Forms.frmMain
        End Get
    End Property

    ''' <summary>
    ''' Makes a source database of its own from a script of tests/data and points the window's source
    ''' server and database fields at it; returns the database's name.
    ''' </summary>
    Public Shared Function Source(relativePath As String) As String
        Dim src As New TestDb(Nothing)
        src.RunFile(relativePath)
        Window.txtSrcServer.Text = "localhost"
        Window.txtSrcDatabase.Text = src.Name
        Return src.Name
    End Function

    Private Sub New(empty As Object)
    End Sub

''' <summary>
    ''' Copies the files of tests/data/images (the list file and schema.ini) and of the named folders
    ''' under it to an image folder of this database's own, and points the window's image folder at it.
    ''' </summary>
    Public Function CopyImages(ParamArray folders() As String) As String
        Dim source = Path.Combine(Data, "images")
        Dim images = Path.Combine(Path.GetTempPath(), Name, "images")
        For Each f In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            Dim relative = f.Substring(source.Length + 1)
            If relative.Contains(Path.DirectorySeparatorChar) AndAlso Not folders.Contains(relative.Split(Path.DirectorySeparatorChar)(0)) Then Continue For
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(images, relative)))
            File.Copy(f, Path.Combine(images, relative))
        Next
        Window.txtSrcImages.Text = images
        Return images
    End Function

    ''' <summary>The lines the jobs wrote to the window's log, joined by ";".</summary>
    Public Shared Function Log() As String
        Return String.Join(";", Window.lstLog.Items.Cast(Of Object))
    End Function

    Private Shared Function FindRoot() As String
        Dim d = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until File.Exists(Path.Combine(d.FullName, "ConversionStorage", "Schema.sql"))
            d = d.Parent
        Loop
        Return d.FullName
    End Function

    ''' <summary>An open connection to this database, as the window's jobs open theirs.</summary>
    Public Function Connect() As SqlConnection
        Dim con As New SqlConnection(SQLCLIENT_CONSTR.Replace("[server]", "localhost").Replace("[database]", Name))
        con.Open()
        Return con
    End Function

    ''' <summary>Runs a T-SQL script whose batches are separated by GO lines.</summary>
    Public Sub Run(script As String)
        For Each batch In Regex.Split(script, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            If batch.Trim() <> "" Then Execute(batch)
        Next
    End Sub

    ''' <summary>Runs a script of tests/data.</summary>
    Public Sub RunFile(relativePath As String)
        Run(File.ReadAllText(Path.Combine(Data, relativePath)))
    End Sub

    Public Function Execute(sql As String, ParamArray values() As Object) As Integer
        Using con = Connect(), cmd = Command(con, sql, values)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function Scalar(sql As String, ParamArray values() As Object) As Object
        Using con = Connect(), cmd = Command(con, sql, values)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>All rows of a query, each as an array of its values.</summary>
    Public Function Rows(sql As String, ParamArray values() As Object) As List(Of Object())
        Dim result As New List(Of Object())
        Using con = Connect(), cmd = Command(con, sql, values), r = cmd.ExecuteReader()
            While r.Read()
                Dim row(r.FieldCount - 1) As Object
                r.GetValues(row)
                result.Add(row)
            End While
        End Using
        Return result
    End Function

    Private Shared Function Command(con As SqlConnection, sql As String, values() As Object) As SqlCommand
        Dim cmd As New SqlCommand(sql, con)
        For i = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Return cmd
    End Function
End Class
