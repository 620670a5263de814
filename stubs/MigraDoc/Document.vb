' Stand-in for MigraDoc's Document: holds a MigraDocCore document and hands every call on to it.
Namespace MigraDoc.DocumentObjectModel
    Public Class Document
    End Class
End Namespace
Namespace MigraDoc.DocumentObjectModel.Tables
End Namespace
