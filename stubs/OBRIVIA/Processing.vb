' Stand-in for the OBRIVIA platform's process results, exceptions and push events (the maker's
' framework, not to be had). The SignalR push is a plain stand-in: it prints and records the event.
Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Utilities.General

Namespace OBRIVIA.Processing.ProcessManager
    ''' <summary>What a process hands back to the form that called it.</summary>
    Public Class ProcessHelper
        Public Property Success As Boolean
        Public Property SuccessMessage As String
        Public Property WarningMessage As String
        Public Property LastException As Exception
        Public Property JSCode As String
        Public Property ConfToken As ConfToken
    End Class

    ''' <summary>A change a process makes to a form field, e.g. new items for a dropdown.</summary>
    Public Class FormAction
        Public Property PropertyName As String
        Public Property changeSQL As Boolean
        Public Property newSqlItems As List(Of BaseCollection)
    End Class

    Public Class FormSender
    End Class
End Namespace

Namespace OBRIVIA.Exceptions
    Public Class LocalizedException
        Inherits Exception

        Public Enum SeverityTypes
            Information
            Warning
            [Error]
            Critical
        End Enum

        Public Property Severity As SeverityTypes = SeverityTypes.Error

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub

        Public Sub New(ByVal Message As String, ByVal Severity As SeverityTypes, ByVal Parameters As Object)
            MyBase.New(Message)
            Me.Severity = Severity
        End Sub

        ''' <summary>Wraps a failure under a message key, e.g. "SendMail_ERR".</summary>
        Public Sub New(ByVal InnerException As Exception, ByVal MessageKey As String)
            MyBase.New(MessageKey & ": " & InnerException.Message, InnerException)
        End Sub

        Public Shared Sub ThrowLocalizedException(ByVal ex As Exception, ByVal Severity As SeverityTypes, ByVal Parameters As Object)
            Throw New LocalizedException(ex, ex.GetType().Name) With {.Severity = Severity}
        End Sub
    End Class
End Namespace

Namespace OBRIVIA.SignalR.Events
    Public Class EventHelper
        Public Enum eEventClass
            Push
        End Enum

        Public Enum eEventType
            Notify
        End Enum

        Public ReadOnly Property EventClass As eEventClass
        Public ReadOnly Property EventType As eEventType
        Public Property sender As Object
        Public Property detailIdentity As String
        Public Property masterIdentity As String

        Public Sub New(ByVal EventClass As eEventClass, ByVal EventType As eEventType)
            Me.EventClass = EventClass
            Me.EventType = EventType
        End Sub
    End Class

    Public Module EventSender
        ''' <summary>Every event pushed, with the user it went to.</summary>
        Public ReadOnly Fired As New List(Of KeyValuePair(Of String, EventHelper))

        Public Sub FireGenericUserEvent(ByVal Evt As EventHelper, ByVal UserName As String)
            SyncLock Fired
                Fired.Add(New KeyValuePair(Of String, EventHelper)(UserName, Evt))
            End SyncLock
            Console.WriteLine("push to " & UserName & ": " & Evt.masterIdentity & " " & Evt.detailIdentity & " " & Newtonsoft.Json.JsonConvert.SerializeObject(Evt.sender))
        End Sub
    End Module
End Namespace
