' Stand-in for the maker's framework: commands, decorators, observers and messages.
' Only the members that the project calls.

Namespace Telroro.Framework.Platform.DevPatterns

    Public Interface ICommand
        Sub Execute()
    End Interface

    ''' <summary>A command made of decorators, run in the order they were added.</summary>
    Public Class Command
        Implements ICommand

        Private ReadOnly decorators As New List(Of CommandDecoratorBase)

        Public Sub AddDecorator(decorator As CommandDecoratorBase)
            decorators.Add(decorator)
        End Sub

        Public Sub Execute() Implements ICommand.Execute
            For Each decorator As CommandDecoratorBase In decorators
                decorator.Execute()
            Next
        End Sub
    End Class

    Public MustInherit Class CommandDecoratorBase
        Protected Friend Overridable Sub Execute()
        End Sub
    End Class

    Namespace Observer
        Public Interface ISubject(Of T)
            Sub AttachObserver(o As IObserver(Of T))
            Sub DetachObserver(o As IObserver(Of T))
            Sub NotifyObservers(m As T)
        End Interface

        Public Interface IObserver(Of T)
            Sub UpdateObserver(m As T)
        End Interface
    End Namespace

    Namespace IntegrationPatterns.MessagingSystems
        Public Interface IMessage(Of THeader, TBody, TAttachments)
            Function GetHeader() As THeader
            Function GetBody() As TBody
            Function GetAttacments() As TAttachments
        End Interface
    End Namespace

End Namespace

Namespace Telroro.Framework.Platform.CommonHelpers.Commands.Decorators

    ''' <summary>Runs each added command on its own thread, waits for all, then rethrows the first failure.</summary>
    Public Class ThreadedCommands
        Inherits DevPatterns.CommandDecoratorBase

        Private ReadOnly commands As New List(Of DevPatterns.Command)

        Public Sub AddCommand(command As DevPatterns.Command)
            commands.Add(command)
        End Sub

        Protected Friend Overrides Sub Execute()
            Dim failures(commands.Count - 1) As Exception
            Dim threads As New List(Of Thread)
            For i As Integer = 0 To commands.Count - 1
                Dim index As Integer = i
                Dim t As New Thread(Sub()
                                        Try
                                            commands(index).Execute()
                                        Catch ex As Exception
                                            failures(index) = ex
                                        End Try
                                    End Sub)
                threads.Add(t)
                t.Start()
            Next
            For Each t As Thread In threads
                t.Join()
            Next
            For Each failure As Exception In failures
                If failure IsNot Nothing Then Throw failure
            Next
        End Sub
    End Class

End Namespace
