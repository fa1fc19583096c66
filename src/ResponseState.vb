' Every field of a call's state gets a non-Nothing default when the object is built, and the
' setters decide what is stored later: strings are trimmed, Nothing is ignored for everything
' except the request buffer, and the error message is also upper-cased.
Imports System.Xml

''' <summary>
''' Holds the state of one service call: the request text, the parsed XML response, an error flag,
''' and the error code and message.
''' </summary>
Friend Class ResponseState
    Private _RequestBuffer As System.Text.StringBuilder
    Private _IsError As Boolean
    Private _XMLResponse As XmlDocument
    Private _TransactionErrorMessage As String
    Private _TransactionErrorCode As String
    Public Sub New()
        _IsError = False
        _RequestBuffer = New System.Text.StringBuilder()
        ' An empty XmlDocument rather than Nothing, so callers can read XMLResponse before any
        ' response has been loaded into it.
        _XMLResponse = New XmlDocument()
        _TransactionErrorMessage = ""
        _TransactionErrorCode = ""
    End Sub
    Public Property TransactionErrorCode() As String
        Get
            Return _TransactionErrorCode
        End Get
        Set(ByVal Value As String)
            If (Not IsNothing(Value)) Then
                ' The code is only trimmed, not upper-cased, so its case is kept as supplied.
                _TransactionErrorCode = Value.Trim()
            End If
        End Set
    End Property
    Public Property TransactionErrorMessage() As String
        Get
            Return _TransactionErrorMessage
        End Get
        Set(ByVal Value As String)
            If (Not IsNothing(Value)) Then
                ' The message is stored trimmed and upper-cased, so " Bad zip " reads back as "BAD
                ' ZIP"; compare against upper-case text.
                _TransactionErrorMessage = Value.Trim().ToUpper()
            End If
        End Set
    End Property
    Public Property XMLResponse() As XmlDocument
        Get
            Return _XMLResponse
        End Get
        Set(ByVal Value As XmlDocument)
            ' Nothing is ignored and the previous document is kept, so XMLResponse cannot be
            ' cleared through this setter.
            If (Not IsNothing(Value)) Then
                _XMLResponse = Value
            End If
        End Set
    End Property
    Public Property IsError() As Boolean
        Get
            Return _IsError
        End Get
        Set(ByVal Value As Boolean)
            If (Not IsNothing(Value)) Then
                _IsError = Value
            End If
        End Set
    End Property
    Public Property RequestBuffer() As System.Text.StringBuilder
        Get
            Return _RequestBuffer
        End Get
        Set(ByVal Value As System.Text.StringBuilder)
            ' Unlike the other setters, this one has no Nothing check, so assigning Nothing makes
            ' RequestBuffer return Nothing afterwards.
            _RequestBuffer = Value
        End Set
    End Property
End Class
