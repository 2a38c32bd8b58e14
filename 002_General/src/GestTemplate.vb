Imports System.Web

''' <summary>
''' Maps a template file name to a row key in OBJ_TEMPLATE (name, domain, group, user and folder),
''' then reads, writes, copies or deletes that row. Every SQL method works on the key fields last
''' set by CaricaStruttura. A method therefore either parses its own FileName first or, like
''' SaveTemplate, relies on a constructor or an earlier call having done so.
''' </summary>
Public Class GestTemplate

    Public Enum TypeTemplate As Byte
        XML = 0
        PRJ = 1
    End Enum
    Public Enum Result As Byte
        Ok = 0
        [Error] = 1
    End Enum


    Private _gridSettings As ParamGriglie
    ''' <summary>
    ''' Helper on the main data connection, used for the domain lookup in CaricaStruttura and for
    ''' error logging.
    ''' </summary>
    Private _myUtil As General
    ''' <summary>
    ''' Helper on the template connection; every OBJ_TEMPLATE statement goes through it.
    ''' </summary>
    Private _myUtilTpl As General
    Private _varHttpContext As HttpContext
    Public ReadOnly Property VarHttpContext() As HttpContext
        Get
            Return _varHttpContext
        End Get
    End Property
    Private _nomeFile As String
    Public ReadOnly Property NomeFile() As String
        Get
            Return _nomeFile
        End Get
    End Property
    Private _idDominio As Integer
    Public ReadOnly Property ID_DOMINIO() As Integer
        Get
            Return _idDominio
        End Get
    End Property
    Private _idGruppo As Integer
    Public ReadOnly Property ID_GRUPPO() As Integer
        Get
            Return _idGruppo
        End Get
    End Property
    Private _idUtente As Integer
    Public ReadOnly Property ID_UTENTE() As Integer
        Get
            Return _idUtente
        End Get
    End Property
    Private _cartella As String
    Public ReadOnly Property Cartella() As String
        Get
            Return _cartella
        End Get
    End Property
    Private _fileType As TypeTemplate
    Public ReadOnly Property FileType() As TypeTemplate
        Get
            Return _fileType
        End Get
    End Property


    ''' <summary>
    ''' Both helpers take their connections and database type from a default ParamGriglie. No file
    ''' is parsed here, so CaricaStruttura must run before SaveTemplate.
    ''' </summary>
    Public Sub New()
        _gridSettings = New ParamGriglie
        _myUtil = New General(_gridSettings.DataConn, _gridSettings.dbTypeData)
        _myUtilTpl = New General(_gridSettings.DataConnTemplate, _gridSettings.dbTypeData)
    End Sub
    ''' <summary>
    ''' The parameter shadows the field, so the settings only build the helpers. Both helpers are
    ''' then forced to SQL Server, one on the main connection and one on the template connection.
    ''' </summary>
    Public Sub New(ByVal _gridSettings As ParamGriglie)
        _myUtil = New General(_gridSettings)
        _myUtilTpl = New General(_gridSettings)

        _myUtil.ConnectionString = _gridSettings.DataConn
        _myUtil.DataBase = General.DataBaseType.MSSqlServer

        _myUtilTpl.ConnectionString = _gridSettings.DataConnTemplate
        _myUtilTpl.DataBase = General.DataBaseType.MSSqlServer
    End Sub

    Public Sub New(ByVal FileName As String)
        _gridSettings = New ParamGriglie
        _myUtil = New General(_gridSettings.DataConn, _gridSettings.dbTypeData)
        _myUtilTpl = New General(_gridSettings.DataConnTemplate, _gridSettings.dbTypeData)

        CaricaStruttura(FileName)
    End Sub
    ''' <summary>
    ''' Only the template helper's connection is set explicitly here; the main helper keeps what
    ''' General builds from the settings.
    ''' </summary>
    Public Sub New(ByVal FileName As String, ByVal _gridSettings As ParamGriglie)
        _myUtil = New General(_gridSettings)
        _myUtilTpl = New General(_gridSettings)
        _myUtilTpl.ConnectionString = _gridSettings.DataConnTemplate

        CaricaStruttura(FileName)
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' SQL literal, for example
    ''' O'Neil becomes O''Neil. Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlEscape(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Splits a name of the form [FOLDER\]NAME[.CLIENT[.GROUP[.USER]]].EXT into the key fields. For
    ''' "f\grid.abc.12.34.xml" the text is upper-cased and gives type XML, folder F, name GRID,
    ''' group 12 and user 34, and the domain id is looked up from the client segment ABC.
    ''' </summary>
    Public Sub CaricaStruttura(ByVal FileName As String)
        Dim vfilename() As String
        Dim orgFileName As String

        orgFileName = FileName.ToUpper()
        vfilename = orgFileName.Split(".")
        ' Only the last dot segment decides the type; any extension other than XML, or none at
        ' all, is treated as PRJ.
        Select Case vfilename(vfilename.Count - 1).ToString
            Case "XML"
                _fileType = TypeTemplate.XML
                orgFileName = orgFileName.Replace(".XML", "")
            Case Else ':PRJ"
                _fileType = TypeTemplate.PRJ
                orgFileName = orgFileName.Replace(".PRJ", "")
        End Select


        ' Only the first two backslash segments are used: the first becomes the folder and the
        ' second the rest of the name.
        If orgFileName.Split("\").Length > 1 Then
            _cartella = orgFileName.Split("\")(0)
            orgFileName = orgFileName.Split("\")(1)
        Else
            _cartella = ""
        End If

        vfilename = orgFileName.Split(".")
        _nomeFile = vfilename(0)
        If vfilename.Count > 1 Then
            ' A second segment of UX sets all three ids to -1 and skips the domain lookup.
            If (vfilename(1) = "UX") Then
                _idDominio = -1
                _idGruppo = -1
                _idUtente = -1
            Else
                orgFileName = orgFileName.Replace(_nomeFile & ".", "")
                Dim siglaCliente As String = orgFileName.Split(".")(0)
                If orgFileName.Split(".").Count > 1 Then
                    orgFileName = orgFileName.Replace(siglaCliente & ".", "")
                    ' Group and user segments go through Convert.ToInt32, so a non-numeric segment
                    ' throws here.
                    _idGruppo = Convert.ToInt32(orgFileName.Split(".")(0))
                    If orgFileName.Split(".").Count > 1 Then
                        orgFileName = orgFileName.Replace(orgFileName.Split(".")(0) & ".", "")
                        _idUtente = Convert.ToInt32(orgFileName)
                    Else
                        _idUtente = 0
                    End If
                Else
                    _idGruppo = 0
                    _idUtente = 0
                End If
                'faccio una query per prendere l'id dom sulla base della sigla cliente


                _idDominio = 0
                ' The client segment is matched against DOMINIO_SUFFISSO; when no row matches, the
                ' domain id stays 0.
                Dim sqlQ As String = "SELECT DOMINIO_ID FROM CRM_DOMINI WHERE DOMINIO_SUFFISSO='" & SqlEscape(siglaCliente) & "'"
                Dim dtQuery As DataTable = _myUtil.getDataTable(CommandType.Text, sqlQ, "CRM_DOMINI", "TemplateHelper.vb r.146", "", "")
                If dtQuery IsNot Nothing AndAlso dtQuery.Rows.Count > 0 Then
                    _idDominio = Convert.ToInt32(dtQuery.Rows(0)("DOMINIO_ID"))
                End If
                If dtQuery IsNot Nothing Then dtQuery.Dispose()
            End If
        Else
            ' A bare name with no client segment keys all three ids to 0.
            _idDominio = 0
            _idGruppo = 0
            _idUtente = 0
        End If


    End Sub

    ''' <summary>
    ''' Writes the template text into the column that matches _fileType, using the key parsed
    ''' earlier. An existing row is updated with a fresh timestamp and user; otherwise a new row is
    ''' inserted with Eliminato 0.
    ''' </summary>
    Public Function SaveTemplate(ByVal _template As String, ByVal _utenteModifica As String) As Result


        Try
            ' The existence check uses the same five-column key as the UPDATE's WHERE clause, so
            ' the rows counted are the rows updated.
            Dim Sql As String = "SELECT * FROM [OBJ_TEMPLATE] WHERE NomeFile='" & SqlEscape(_nomeFile) & "' AND ID_DOMINIO=" & _idDominio.ToString & " AND ID_GRUPPO=" & _idGruppo.ToString & " AND ID_UTENTE=" & _idUtente.ToString & " AND CARTELLA ='" & SqlEscape(_cartella) & "'"
            Dim dtResult As DataTable = _myUtilTpl.getDataTable(CommandType.Text, Sql, "OBJ_TEMPLATE", "TemplateHelper.vb r.178", "", "")
            Dim templateSql As String = SqlEscape(_template)

            If dtResult IsNot Nothing AndAlso dtResult.Rows.Count > 0 Then
                'l'ho già inserito devo fare Update
                Sql = "UPDATE OBJ_TEMPLATE SET "
                If _fileType = TypeTemplate.XML Then
                    ' The N prefix makes the escaped text a Unicode literal.
                    Sql &= "[XML]=N'" & templateSql & "',"
                Else
                    Sql &= "[PRJ]=N'" & templateSql & "',"
                End If
                Sql &= "[DATAMODIFICA]=CURRENT_TIMESTAMP,[UTENTEMODIFICA]='" & SqlEscape(_utenteModifica) & "' WHERE NomeFile='" & SqlEscape(_nomeFile) & _
                "' AND ID_DOMINIO=" & _idDominio.ToString & " AND ID_GRUPPO=" & _idGruppo.ToString & " AND ID_UTENTE=" & _idUtente.ToString & " AND CARTELLA ='" & SqlEscape(_cartella) & "'"

            Else
                Sql = "INSERT INTO [OBJ_TEMPLATE] ([NomeFile],[ID_DOMINIO],[ID_GRUPPO],[ID_UTENTE],[Cartella],"
                If _fileType = TypeTemplate.XML Then
                    Sql &= "[XML],"
                Else
                    Sql &= "[PRJ],"
                End If
                Sql &= "[UTENTEMODIFICA],[Eliminato]) VALUES('" & SqlEscape(_nomeFile) & "'," & _idDominio.ToString & "," & _idGruppo.ToString & "," & _idUtente.ToString & ",'" & SqlEscape(_cartella) & "',N'" & templateSql & "','" & SqlEscape(_utenteModifica) & "',0)"


            End If
            ' A failure of the write itself is logged through the main helper and returns Error; a
            ' failure of the lookup is handled the same way by the outer handler.
            Try
                _myUtilTpl.ExecuteSQLCommand(Sql, "TemplateHelper.vb r.211", "", CommandType.Text, "")
                Return Result.Ok
            Catch ex As Exception
                _myUtil.ScriviLog(General.MessageType.Errore, "SaveTemplate", ex.Message, "TemplateHelper.vb R.214", "", "", "")
                Return Result.Error
            End Try
        Catch ex As Exception
            _myUtil.ScriviLog(General.MessageType.Errore, "SaveTemplate", ex.Message, "TemplateHelper.vb R.219", "", "", "")
            Return Result.Error
        End Try

    End Function

    ''' <summary>
    ''' Re-parses FileName, then returns an XDocument for XML templates or the raw string for PRJ
    ''' ones. It returns Nothing when no row matches or when anything throws, including an XML parse
    ''' error.
    ''' </summary>
    Public Function ReadTemplate(ByVal FileName As String) As Object
        Dim _toReturn As Object = Nothing
        Try
            CaricaStruttura(FileName)
            Dim sql As String = "SELECT [XML], [PRJ] FROM OBJ_TEMPLATE WHERE [NomeFile] = '" & SqlEscape(_nomeFile) & "' AND ID_DOMINIO=" & _idDominio.ToString & " AND ID_GRUPPO=" & _idGruppo.ToString & " AND ID_UTENTE=" & _idUtente.ToString & " AND CARTELLA='" & SqlEscape(_cartella) & "'"
            Dim dtTpl As DataTable = _myUtilTpl.getDataTable(CommandType.Text, sql, "OBJ_TEMPLATE_XML", "TemplateHelper.vb r.238", "", "")
            If dtTpl IsNot Nothing AndAlso dtTpl.Rows.Count > 0 Then
                Select Case _fileType
                    Case TypeTemplate.XML
                        _toReturn = XDocument.Parse(dtTpl.Rows(0)("XML").ToString)
                    Case TypeTemplate.PRJ
                        _toReturn = dtTpl.Rows(0)("PRJ").ToString
                End Select

            End If
            dtTpl.Dispose()
            Return _toReturn
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies the source template row to a new key. The target is parsed first and its key kept in
    ''' locals, because parsing the source overwrites the fields. Any existing target row is then
    ''' physically deleted, so the INSERT ... SELECT leaves a single row. Prj, XML and Eliminato
    ''' come from the source, while the date and user are new. A missing source row inserts nothing,
    ''' and afterwards the instance holds the source's key.
    ''' </summary>
    Public Function DuplicaTemplate(ByVal FileName As String, ByVal NewFileName As String, ByVal _userId As String) As Boolean
        Try
            CaricaStruttura(NewFileName)
            Dim _nome As String = _nomeFile
            Dim _iddom As String = _idDominio.ToString()
            Dim _idgru As String = _idGruppo.ToString()
            Dim _idut As String = _idUtente.ToString()
            Dim _cart As String = _cartella
            Delete(NewFileName, _userId, False)
            CaricaStruttura(FileName)
            Dim StrSql As String
            StrSql = "INSERT INTO OBJ_TEMPLATE (NomeFile, ID_DOMINIO, ID_GRUPPO, ID_UTENTE, Cartella,[Prj],[XML], DATAMODIFICA,UTENTEMODIFICA, Eliminato) SELECT '" & SqlEscape(_nome) & "' , " & _iddom & ", " & _idgru & ", " & _idut & ", '" & SqlEscape(_cart) & "',[Prj], [XML], GETDATE(), '" & SqlEscape(_userId) & "', Eliminato FROM OBJ_TEMPLATE WHERE NomeFile='" & SqlEscape(_nomeFile) & "' AND ID_DOMINIO=" & _idDominio.ToString & " AND ID_GRUPPO=" & _idGruppo.ToString & " AND ID_UTENTE=" & _idUtente.ToString & " AND CARTELLA='" & SqlEscape(_cartella) & "'"
            Dim _result As Boolean = _myUtilTpl.ExecuteSQLCommand(StrSql, "TemplateHelper.vb r.260", "DuplicaTemplate", CommandType.Text, _userId)
            Return _result
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Re-parses FileName, then either marks the row Eliminato = 1 with the modifying user and time
    ''' (Logica True) or deletes it. Only an exception gives Error, because the result of
    ''' ExecuteSQLCommand is not checked.
    ''' </summary>
    Public Function Delete(ByVal FileName As String, ByVal _utenteModifica As String, Optional ByVal Logica As Boolean = False) As Result
        Try
            CaricaStruttura(FileName)
            Dim vSql As String
            If Logica Then
                vSql = "UPDATE [OBJ_TEMPLATE] SET [DATAMODIFICA] = CURRENT_TIMESTAMP, [UTENTEMODIFICA] = '" & SqlEscape(_utenteModifica) & "', [Eliminato] = 1 " & _
                       "WHERE [NomeFile] ='" & SqlEscape(_nomeFile) & "' AND [ID_DOMINIO] = " & _idDominio.ToString & " AND [ID_GRUPPO] = " & _idGruppo.ToString & " AND [ID_UTENTE] =" & _idUtente.ToString & " AND [Cartella] = '" & SqlEscape(_cartella) & "'"
            Else
                vSql = "DELETE FROM [OBJ_TEMPLATE]  WHERE [NomeFile] ='" & SqlEscape(_nomeFile) & "' AND [ID_DOMINIO] = " & _idDominio.ToString & " AND [ID_GRUPPO] = " & _idGruppo.ToString & " AND [ID_UTENTE] =" & _idUtente.ToString & " AND [Cartella] = '" & SqlEscape(_cartella) & "'"
            End If
            _myUtilTpl.ExecuteSQLCommand(vSql, "TemplateHelper.vb r.331", "", CommandType.Text, "")
            Return Result.Ok 'tutto ok
        Catch ex As Exception
            Return Result.Error 'errore
        End Try

    End Function


End Class
