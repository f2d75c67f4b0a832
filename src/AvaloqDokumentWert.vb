''' <summary>
''' Holds one document parameter as a name and value pair. It is marked serializable so it can be
''' written into the binary stream of an AvaloqDokumentWerte, whose parameter list holds these
''' pairs.
''' </summary>
<Serializable()> _
Public Class AvaloqDokumentWert
    Private m_Name As String
    Private m_Value As String

    Public Sub New(ByVal name As String, ByVal value As String)
        m_Name = name
        m_Value = value
    End Sub
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property
    Public Property Value() As String
        Get
            Return m_Value
        End Get
        Set(ByVal value As String)
            m_Value = value
        End Set
    End Property
End Class
