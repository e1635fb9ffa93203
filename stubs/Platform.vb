' Stand-in for the maker's framework and its application server: sessions, tasks and an
' in-process server that runs them. Only the members that the project calls; no network.

Namespace Telroro.Framework.Platform

    Public Class ESSessionContext
        Public Property DatabaseID As String
        Public Property CompanyID As String
        Public Property BranchID As String
        Public Property UserID As String
        Public Property Passwd As String
        Public Property Language As String
    End Class

    Public Class ESSession
        Public Property SessionCtx As New ESSessionContext
    End Class

    Public Interface IESTask
        Function Run(inArgs As ESTaskInArgs) As ESTaskResults
    End Interface

    ''' <summary>Task inputs; a key that was never set reads as Nothing.</summary>
    Public Class ESTaskInArgs
        Public ReadOnly Property TaskID As String
        Public ReadOnly Property CustomInArgs As New CustomArgs
        ''' <summary>The session the server runs the task in, handed to ServicesBaseBC.Init.</summary>
        Friend Property Session As ESSession

        Public Sub New(taskID As String, mode As Integer)
            Me.TaskID = taskID
        End Sub

        Public Class CustomArgs
            Inherits Dictionary(Of String, Object)

            Default Public Shadows Property Item(key As String) As Object
                Get
                    Dim value As Object = Nothing
                    TryGetValue(key, value)
                    Return value
                End Get
                Set(value As Object)
                    MyBase.Item(key) = value
                End Set
            End Property
        End Class
    End Class

    Public Class ESTaskResults
    End Class

    ''' <summary>A client session whose tasks run on the (in-process) application server.</summary>
    Public Class ESProxySession
        Inherits ESSession
        Implements IESTask

        Public Shared Property ServerID As String
        ''' <summary>Only recorded: the stand-in server runs in this process.</summary>
        Public Shared Property ServerURL As String

        Public Function Run(inArgs As ESTaskInArgs) As ESTaskResults Implements IESTask.Run
            Return ApplicationServer.RunTask(Me, inArgs)
        End Function
    End Class

    ''' <summary>Light remote sessions, opened on the server and used by their ID.</summary>
    Public Class ESLightSession
        Public Enum RemoteSessionType
            SingletonServerProxy
        End Enum

        Private Shared ReadOnly sessions As New ConcurrentDictionary(Of String, ESSession)

        ''' <summary>Sign-in stand-in: any credentials open a session.</summary>
        Public Shared Function GetSessionID(serverID As String, databaseID As String, companyID As String, branchID As String,
                                            userID As String, passwd As String, loginDate As Date, language As String,
                                            sessionType As RemoteSessionType, url As String) As String
            Dim session As New ESSession
            With session.SessionCtx
                .DatabaseID = databaseID
                .CompanyID = companyID
                .BranchID = branchID
                .UserID = userID
                .Passwd = passwd
                .Language = language
            End With
            Dim id As String = Guid.NewGuid().ToString()
            sessions(id) = session
            Return id
        End Function

        Public Shared Function Execute(sessionID As String, inArgs As ESTaskInArgs) As ESTaskResults
            Dim session As ESSession = Nothing
            If Not sessions.TryGetValue(sessionID, session) Then
                Throw New InvalidOperationException(String.Format("No light session with ID '{0}'.", sessionID))
            End If
            Return ApplicationServer.RunTask(session, inArgs)
        End Function
    End Class

    ''' <summary>
    ''' The application server: creates the task class named by "__CLASS__" ("type,assembly"),
    ''' hands it the session with the in-args and runs it.
    ''' </summary>
    Friend Module ApplicationServer
        Friend Function RunTask(session As ESSession, inArgs As ESTaskInArgs) As ESTaskResults
            Dim taskType As Type = Type.GetType(CStr(inArgs.CustomInArgs("__CLASS__")), True)
            Dim task As IESTask = CType(Activator.CreateInstance(taskType, True), IESTask)
            inArgs.Session = session
            Return task.Run(inArgs)
        End Function
    End Module

End Namespace

Namespace Telroro.Framework.Platform.CommonServices

    Public Class ServicesBaseBC
        Protected Property InArgs As ESTaskInArgs
        Protected Property Session As ESSession

        Protected Sub Init(inArgs As ESTaskInArgs)
            Me.InArgs = inArgs
            Me.Session = inArgs.Session
        End Sub
    End Class

End Namespace
