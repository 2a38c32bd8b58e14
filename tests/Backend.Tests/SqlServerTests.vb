Imports System.Data.SqlClient

'General.General against the SQL Server stand-in: the path every job reads and writes through.
Public Class SqlServerTests
    Implements IClassFixture(Of SqlServerFixture)

    Private ReadOnly db As SqlServerFixture
    Private ReadOnly util As General.General

    Public Sub New(fixture As SqlServerFixture)
        db = fixture
        util = New General.General(db.Settings(), db.ConnectionString, General.General.DataBaseType.MSSqlServer)
    End Sub

    <Fact>
    Public Sub WritesAndReadsBackWithTypes()
        Assert.True(util.ExecuteSQLCommand("INSERT INTO CRM_DOMINI (DOMINIO_DESCRIZ, DOMINIO_SUFFISSO) VALUES ('Prova', 'PRV')", "test", ""))
        Dim dt As DataTable = util.getDataTable(CommandType.Text, "SELECT DOMINIO_ID, DOMINIO_DESCRIZ FROM CRM_DOMINI WHERE DOMINIO_SUFFISSO = 'PRV'", "dt", "test")
        Assert.Equal("Prova", dt.Rows(0)("DOMINIO_DESCRIZ"))
        Assert.IsType(Of Integer)(dt.Rows(0)("DOMINIO_ID"))
        Assert.Equal(dt.Rows(0)("DOMINIO_ID"), util.QueryScalar(CommandType.Text, "SELECT DOMINIO_ID FROM CRM_DOMINI WHERE DOMINIO_SUFFISSO = 'PRV'", "test", ""))
    End Sub

    <Fact>
    Public Sub FailingStatementIsLoggedInCrmLog()
        Assert.Null(util.getDataTable(CommandType.Text, "SELECT * FROM TABELLA_CHE_NON_ESISTE", "dt", "pagina di prova"))
        Dim logged As Object = util.QueryScalar(CommandType.Text, "SELECT COUNT(*) FROM CRM_LOG WHERE PROCEDURA = 'getDataTable' AND PAGINA = 'pagina di prova' AND MESSAGGIO LIKE '%TABELLA_CHE_NON_ESISTE%'", "test", "")
        Assert.Equal(1, CInt(logged))
    End Sub

    <Fact>
    Public Sub ParameterisedCommandReturnsBytes()
        Dim content As Byte() = {0, 1, 2, 250, 255}
        Using conn As New SqlConnection(db.Settings().DataConnOBJ)
            conn.Open()
            Call New SqlCommand("CREATE TABLE FILE_PROVA (ID int, FileContent varbinary(max))", conn).ExecuteNonQuery()
            Dim ins As New SqlCommand("INSERT INTO FILE_PROVA (ID, FileContent) VALUES (@id, @content)", conn)
            ins.Parameters.AddWithValue("@id", 7)
            ins.Parameters.AddWithValue("@content", content)
            ins.ExecuteNonQuery()
            Dim sel As New SqlCommand("SELECT FileContent FROM FILE_PROVA WHERE ID = @id", conn)
            sel.Parameters.AddWithValue("@id", 7)
            Assert.Equal(content, CType(sel.ExecuteScalar(), Byte()))
        End Using
    End Sub

End Class
