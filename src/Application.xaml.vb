''' <summary>
''' Application class with no members or handlers declared here.
''' </summary>
Class Application

End Class
