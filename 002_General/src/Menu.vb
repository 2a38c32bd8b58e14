Imports System.Web

Public Class Menu

    Dim VarHttpContext As HttpContext
    
    Public Sub New(ByRef ProjectSession As Object)
       
    End Sub

  
    ''' <summary>
    ''' Returns True for every URL; the argument is not examined.
    ''' </summary>
    Public Function TestUrl(ByVal _pageUrl As String) As Boolean
         Return True
    End Function

    
End Class
