''' <summary>
''' A registry key that the Registry class opens as a base key: its handle, its name, whether it
''' may be written and whether it is a root key.
''' </summary>
Public Class RegistryKey
    Private m_Handle As UInt32
    Private m_Name As String
    Private m_Writable As Boolean
    Private m_IsRoot As Boolean

    Public Sub New(ByVal Handle As UInt32, ByVal Name As String, ByVal Writable As Boolean, ByVal IsRoot As Boolean)
        m_Handle = Handle
        m_Name = Name
        m_Writable = Writable
        m_IsRoot = IsRoot
    End Sub
End Class
