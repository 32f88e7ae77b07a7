Imports System.Xml.Serialization
Imports System.Net.Sockets
Imports UTS_Core
Imports UTS_Core.UTSModule.Service

''' <summary>
''' Holds the service's task list for XML serialization; XmlInclude lets the serializer handle the
''' derived task types stored in Tasks.
''' </summary>
<XmlInclude(GetType(ServiceSettings))>
<XmlInclude(GetType(ServiceTask))>
<XmlInclude(GetType(DbSyncServiceTask))>
<XmlInclude(GetType(ListenJsonFileServiceTask))>
Public Class ServiceSettings
    Public Tasks As New List(Of ServiceTask)


End Class
