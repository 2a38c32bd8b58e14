Imports Newtonsoft.Json
''' <summary>
''' Definizione della classe che rappresenterà lo user e il group. Lo user verrà inizializzato dopo la user login
''' </summary>
Public Class UserAndGroup

End Class
