' Provides a helper that writes a SQL condition comparing a column with the current time, and a
' service behaviour that plugs an error handler into the host. When WcfErrorBehaviour is placed as
' an attribute on a service, WCF calls ApplyDispatchBehavior while the host opens, and that call
' adds one shared WcfErrorHandler to every channel dispatcher.
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.ServiceModel




Module [global]
    ''' <summary>
    ''' Builds the condition from Fld and the current time as formatted by WQ.getForDB; op "gt"
    ''' selects the later-than form and any other value the earlier-than form. Example with Fld DATA
    ''' and op "gt": DATA &gt;T OR TO_DATE(T)-TO_DATE(DATA) &lt; 0  AND DATA is NOT NULL, where T is
    ''' the formatted current time.
    ''' </summary>
    Function getNowCondition(ByVal Fld As String, Optional ByVal op As String = "gt") As String
        'SELEZIONA LE CHIAMATE SUCCESSIVE AD ORA
        Dim ora = System.DateTime.Now
        Dim query = ""

        If op = "gt" Then
            query += Fld + " >" + WQ.getForDB(ora)
            ' Inside this branch op is always "gt", so the IIf yields "<"; in the else branch the
            ' same expression yields ">".
            query += " OR TO_DATE(" + WQ.getForDB(ora) + ")-TO_DATE(" + Fld + ") " + IIf(op = "gt", "<", ">") + " 0 "
            query += " AND " + Fld + " is NOT NULL"
        Else
            query += Fld + " <" + WQ.getForDB(ora)
            query += " OR TO_DATE(" + WQ.getForDB(ora) + ")-TO_DATE(" + Fld + ") " + IIf(op = "gt", "<", ">") + " 0 "
            query += " AND " + Fld + " is NOT NULL"
        End If


        Return query

    End Function
End Module

Public Class WcfErrorHandler
    Implements System.ServiceModel.Dispatcher.IErrorHandler

    '***** handle error
    Public Function HandleError(ByVal ex As Exception) As Boolean Implements System.ServiceModel.Dispatcher.IErrorHandler.HandleError

        ' Returning True tells WCF the error has been handled, so it does not abort the session or
        ' the instance context.
        Return True

    End Function

    '***** provide error fault
    Public Sub ProvideFault(ByVal ex As Exception, ByVal version As System.ServiceModel.Channels.MessageVersion, ByRef fault As System.ServiceModel.Channels.Message) Implements System.ServiceModel.Dispatcher.IErrorHandler.ProvideFault

    End Sub

End Class

Public Class WcfErrorBehaviour
    Inherits Attribute
    Implements IServiceBehavior

    Private Sub AddBindingParameters(ByVal serviceDescription As ServiceDescription, ByVal serviceHostBase As ServiceHostBase, ByVal endpoints As System.Collections.ObjectModel.Collection(Of ServiceEndpoint), ByVal bindingParameters As System.ServiceModel.Channels.BindingParameterCollection) Implements IServiceBehavior.AddBindingParameters

    End Sub

    Private Sub ApplyDispatchBehavior(ByVal serviceDescription As System.ServiceModel.Description.ServiceDescription, ByVal serviceHostBase As System.ServiceModel.ServiceHostBase) Implements IServiceBehavior.ApplyDispatchBehavior
        Dim errorBahaviour As New WcfErrorHandler
        Dim channelDispatcher As ChannelDispatcher
        For Each channelDispatcher In serviceHostBase.ChannelDispatchers
            channelDispatcher.ErrorHandlers.Add(errorBahaviour)
        Next
    End Sub

    Private Sub System_ServiceModel_Description_IServiceBehavior_Validate(ByVal serviceDescription As ServiceDescription, ByVal serviceHostBase As ServiceHostBase) Implements IServiceBehavior.Validate
        'nothing to validate

    End Sub

End Class
