Namespace CylaTia
''' <summary>
''' Base class of the store-backed administration classes, such as Clients.WebAdmin.Directory.
''' </summary>
Public Class Store

End Class
End Namespace
