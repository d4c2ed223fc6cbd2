''' <summary>
''' An empty window class with no members or handlers declared here.
''' </summary>
Public Class Window1

End Class
