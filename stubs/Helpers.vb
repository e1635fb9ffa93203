' Stand-in for the maker's framework helpers and business entities. Only the members that the
' project calls.

Namespace Telroro.Framework.Helpers.Common.Factories
    Public Class ObjectFactory
        ''' <summary>Creates the named class with these constructor arguments; Nothing when no such class is found.</summary>
        Public Shared Function CreateByAssemblyQualifiedName(name As String, args() As Object) As Object
            Dim objectType As Type = Type.GetType(name, False)
            If objectType Is Nothing Then Return Nothing
            Return Activator.CreateInstance(objectType, args)
        End Function
    End Class
End Namespace

Namespace Telroro.Framework.Windows.Shared
    Public Interface IExecuteCommand
        Sub ExecuteCommand(sender As Object, command As String, args As Object)
    End Interface
End Namespace

Namespace Telroro.BusinessRules.BE
    Public Class Param
        Public ReadOnly Property ParamName As String
        Public Property ParamValue As String

        Public Sub New(name As String, value As String)
            ParamName = name
            ParamValue = value
        End Sub
    End Class
End Namespace
