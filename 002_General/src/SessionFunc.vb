Imports System.Web
Imports System.Web.UI.Page
Imports System.IO

''' <summary>
''' Wraps the current HttpContext for session cleanup, logout and session checks.
''' </summary>
Public Class SessionFunc

    Private VarHttpContext As HttpContext

    ''' <summary>
    ''' The argument is converted to HttpContext on assignment, so any other type throws.
    ''' </summary>
    Sub New(ByRef ProjectSession As Object)
        VarHttpContext = ProjectSession
    End Sub
    ''' <summary>
    ''' Clears, removes and abandons the session, and always returns True.
    ''' </summary>
    Public Function SvuotaVariabiliSessione() As Boolean
        VarHttpContext.Session.Clear()
        VarHttpContext.Session.RemoveAll()
        VarHttpContext.Session.Abandon()
        Return True
    End Function

    ''' <summary>
    ''' Recursively deletes the folder at GUILogPath followed by the SessionID. Errors are
    ''' swallowed, so the result is always True.
    ''' </summary>
    Public Function ClearLogDir() As Boolean
        Try
            Dim ParamGriglia As New ParamGriglie
            If Directory.Exists(ParamGriglia.GUILogPath & VarHttpContext.Session.SessionID) Then
                Directory.Delete(ParamGriglia.GUILogPath & VarHttpContext.Session.SessionID, True)
            End If
        Catch ex As Exception

        End Try
        Return True
    End Function
    ''' <summary>
    ''' Closes the access-log entry, deletes the session log folder, removes the session from the
    ''' Application "Accessi" dictionary, then empties the session. A database or folder failure
    ''' makes it return False, but the dictionary removal and session clearing still run.
    ''' </summary>
    Public Function LogOff() As Boolean

        Dim mygen As New General
        Dim ParamGriglie As ParamGriglie = New ParamGriglie
        Dim Esito As Boolean = True

        Try
            mygen.ConnectionString = ParamGriglie.DataConn
            mygen.DataBase = ParamGriglie.dbTypeData

            Dim SQLStr As String
            ' Only rows with no exit time yet are stamped, so a repeated logoff keeps the first
            ' exit time.
            SQLStr = "UPDATE CRM_LOG_ACCESSI SET Accesso_DataOut = getdate() WHERE Accesso_Utente=" & VarHttpContext.Session("UserID").ToString & " AND Accesso_Session='" & VarHttpContext.Session.SessionID & "' AND Accesso_DataOut is NULL "

            mygen.ExecuteSQLCommand(SQLStr, "SessionFunc.vb R.36", VarHttpContext.Session.SessionID, CommandType.Text, VarHttpContext.Session("UserID"))

            Dim ParamGriglia As New ParamGriglie
            If Directory.Exists(ParamGriglia.GUILogPath & VarHttpContext.Session.SessionID) Then
                Directory.Delete(ParamGriglia.GUILogPath & VarHttpContext.Session.SessionID, True)

            End If

        Catch ex As Exception
            Esito = False
        End Try

        'Cancella la sessione dalle sessioni attive
        VarHttpContext.Application.Lock()
        ' The Finally block always releases the Application lock, even if the removal throws.
        Try
            Dim Accessi As Dictionary(Of String, DateTime) = CType(VarHttpContext.Application("Accessi"), Dictionary(Of String, DateTime))
            If Not Accessi Is Nothing Then
                ' The key has the form UserID_UserDom_SessionID, for example "12_DOM_xyz".
                Accessi.Remove(VarHttpContext.Session("UserID") + "_" + VarHttpContext.Session("UserDom") + "_" + VarHttpContext.Session.SessionID)
                VarHttpContext.Application("Accessi") = Accessi
            End If
        Finally
            VarHttpContext.Application.UnLock()
        End Try
        SvuotaVariabiliSessione()
        Return Esito
    End Function

    Public Function CheckSession() As Boolean
        ' A missing key reads as Nothing, which compares equal to "". So if any of the three
        ' values is absent or empty, the session is emptied and the method returns False.
        If VarHttpContext.Session("UserId") = "" Or VarHttpContext.Session("UserSID") = "" Or VarHttpContext.Session("UserDom") = "" Then
            SvuotaVariabiliSessione()
            Return False
        Else
            Return True
        End If
    End Function

End Class
