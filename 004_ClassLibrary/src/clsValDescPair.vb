''' <summary>
''' Pairs an arbitrary value with a display string. ToString returns only the description, so
''' anything that shows the object as text displays the description while the value is carried along
''' with it.
''' </summary>
Public Class clsValDescPair
    Private m_Val As Object
    Public Property Value() As Object
        Get
            Return m_Val
        End Get
        Set(ByVal Value As Object)
            m_Val = Value
        End Set
    End Property

    Private m_Desc As String
    Public Property Description() As String
        Get
            Return m_Desc
        End Get
        Set(ByVal Value As String)
            m_Desc = Value
        End Set
    End Property
    Public Sub New(ByVal NewValue As Object, _
                ByVal NewDesc As String)
        m_Val = NewValue
        m_Desc = NewDesc
    End Sub

    Public Overrides Function ToString() As String
        ToString = m_Desc
    End Function
End Class
