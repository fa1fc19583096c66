''' <summary>
''' Holds the proxy configuration in six fields that start out disabled, with empty strings and port
''' 0, and change only through the property setters. The string setters ignore Nothing and store the
''' value trimmed. The port setter ignores negative numbers, and the Boolean setter always stores
''' its value. ValidateProxy returns True at once when the proxy is disabled. When it is enabled, it
''' checks the ID, then the password, then the address; on the first empty one it writes that
''' message into ErrorMessage and returns False, so each call reports at most one message. Domain
''' and port are never checked, and ErrorMessage is left untouched on success. For example, enabled
''' with ID "u" and a password of spaces, which the setter trimmed to "", yields the password
''' message and False.
''' </summary>
Friend Class ProxySettings
    Private _ProxyEnabled As Boolean
    Private _ProxyID As String
    Private _ProxyPassword As String
    Private _ProxyDomain As String
    Private _ProxyAddress As String
    Private _ProxyPort As Integer

    Public Sub New()
        _ProxyEnabled = False
        _ProxyID = ""
        _ProxyPassword = ""
        _ProxyDomain = ""
        _ProxyAddress = ""
        _ProxyPort = 0
    End Sub
    Public Property ProxyPort() As Integer
        Get
            Return _ProxyPort
        End Get
        Set(ByVal Value As Integer)
            If (Not IsNothing(Value) AndAlso Value >= 0) Then
                _ProxyPort = Value
            End If
        End Set
    End Property
    Public Property ProxyAddress() As String
        Get
            Return _ProxyAddress
        End Get
        Set(ByVal Value As String)
            If (Not IsNothing(Value)) Then
                _ProxyAddress = Value.Trim()
            End If
        End Set
    End Property
    Public Property ProxyDomain() As String
        Get
            Return _ProxyDomain
        End Get
        Set(ByVal Value As String)
            If (Not IsNothing(Value)) Then
                _ProxyDomain = Value.Trim()
            End If
        End Set
    End Property
    Public Property ProxyPassword() As String
        Get
            Return _ProxyPassword
        End Get
        Set(ByVal Value As String)
            If (Not IsNothing(Value)) Then
                _ProxyPassword = Value.Trim()
            End If
        End Set
    End Property
    Public Property ProxyID() As String
        Get
            Return _ProxyID
        End Get
        Set(ByVal Value As String)
            If (Not IsNothing(Value)) Then
                _ProxyID = Value.Trim()
            End If
        End Set
    End Property
    Public Property ProxyEnabled() As Boolean
        Get
            Return _ProxyEnabled
        End Get
        Set(ByVal Value As Boolean)
            If (Not IsNothing(Value)) Then
                _ProxyEnabled = Value
            End If
        End Set
    End Property
    Friend Function ValidateProxy(ByRef ErrorMessage As String) As Boolean
        If (_ProxyEnabled) Then
            If (_ProxyID = "") Then
                ErrorMessage = "Proxy ID is required when proxy is enabled"
            ElseIf (_ProxyPassword = "") Then
                ErrorMessage = "Proxy Password is required when proxy is enabled"
            ElseIf (_ProxyAddress = "") Then
                ErrorMessage = "Proxy Address is required"
            Else
                Return True
            End If
        Else
            Return True
        End If
        Return False
    End Function
End Class
