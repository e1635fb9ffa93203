Namespace Global.Telroro.Tests.IBLL

    Public Interface Actions
        Function Read(session As Telroro.Framework.Platform.ESSession, gid As Guid) As BE.Actions
    End Interface

    Public Interface TestCases
        Function Read(session As Telroro.Framework.Platform.ESSession, gid As Guid) As BE.TestCases
    End Interface

    Public Interface Sets
        Function Read(session As Telroro.Framework.Platform.ESSession, gid As Guid) As BE.Sets
    End Interface

    Public Interface Lists
        Function Read(session As Telroro.Framework.Platform.ESSession, gid As Guid) As BE.Lists
    End Interface

End Namespace

Namespace Global.Telroro.Tests.BLL

    ''' <summary>
    ''' The store: a folder named by the session's SessionCtx.DatabaseID, one file a stored
    ''' definition, &lt;folder&gt;/&lt;Actions|TestCases|Sets|Lists&gt;/&lt;GID&gt;.xml, holding that
    ''' BE DataSet as DataSet XML.
    ''' </summary>
    Friend Module XmlStore
        ''' <summary>
        ''' The subfolder is T's DataSetName, which T's constructor sets. For example, DatabaseID
        ''' "data" with BE.Sets reads data/Sets/&lt;gid&gt;.xml, and a relative DatabaseID resolves
        ''' against the current directory. A missing file or folder makes ReadXml throw.
        ''' </summary>
        Friend Function Read(Of T As {DataSet, New})(session As Telroro.Framework.Platform.ESSession, gid As Guid) As T
            ' Creating T first gives ReadXml the typed tables to load into, so the loaded rows are
            ' the typed rows that the engine reads.
            Dim data As New T
            data.ReadXml(Path.Combine(session.SessionCtx.DatabaseID, data.DataSetName, gid.ToString() & ".xml"))
            Return data
        End Function
    End Module

    Friend Class Actions
        Implements IBLL.Actions

        ''' <summary>
        ''' Each reader only picks its DataSet type for XmlStore.Read; no reader caches a result, so
        ''' every call reads the file again.
        ''' </summary>
        Public Function Read(session As Telroro.Framework.Platform.ESSession, gid As Guid) As BE.Actions Implements IBLL.Actions.Read
            Return XmlStore.Read(Of BE.Actions)(session, gid)
        End Function
    End Class

    Friend Class TestCases
        Implements IBLL.TestCases

        Public Function Read(session As Telroro.Framework.Platform.ESSession, gid As Guid) As BE.TestCases Implements IBLL.TestCases.Read
            Return XmlStore.Read(Of BE.TestCases)(session, gid)
        End Function
    End Class

    Friend Class Sets
        Implements IBLL.Sets

        Public Function Read(session As Telroro.Framework.Platform.ESSession, gid As Guid) As BE.Sets Implements IBLL.Sets.Read
            Return XmlStore.Read(Of BE.Sets)(session, gid)
        End Function
    End Class

    Friend Class Lists
        Implements IBLL.Lists

        Public Function Read(session As Telroro.Framework.Platform.ESSession, gid As Guid) As BE.Lists Implements IBLL.Lists.Read
            Return XmlStore.Read(Of BE.Lists)(session, gid)
        End Function
    End Class

End Namespace

Namespace Global.Telroro.Tests.BLLFactory

    Public Class Actions
        ''' <summary>
        ''' Each call returns a new reader, and only the IBLL interface is visible outside because
        ''' the BLL classes are Friend.
        ''' </summary>
        Public Shared Function Create() As IBLL.Actions
            Return New BLL.Actions
        End Function
    End Class

    Public Class TestCases
        Public Shared Function Create() As IBLL.TestCases
            Return New BLL.TestCases
        End Function
    End Class

    Public Class Sets
        Public Shared Function Create() As IBLL.Sets
            Return New BLL.Sets
        End Function
    End Class

    Public Class Lists
        Public Shared Function Create() As IBLL.Lists
            Return New BLL.Lists
        End Function
    End Class

End Namespace
