' Lists two format choices for serialization, Binary and Document.
Imports System.Runtime.Serialization.Formatters.Binary

Namespace objectXmlSerializer
Public Enum SerializedFormat
    Binary
    Document
End Enum
End Namespace
