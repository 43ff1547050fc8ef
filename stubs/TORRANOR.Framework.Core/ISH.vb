' Stand-in for the host's ISH.* libraries (data sources, documents, logging, plug-ins,
' configuration and the Windows Forms data grid): a plain stand-in with the members this module
' calls. No SQL engine runs here: a data source holds its tables in a DataSet.
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Namespace ISH.XMLStructure

    Public Class ISHDataSource
        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String

        ''' <summary>
        ''' The source's tables, named schema.table as in its database.
        ''' </summary>
        Public ReadOnly Property Data As New DataSet()

        ''' <summary>
        ''' Answers "select top N * from schema.table" from the tables held; throws for any other
        ''' query and for a table the source lacks, as the database would.
        ''' </summary>
        Public Function RunQuery(sql As String) As DataTable
            Dim query = Regex.Match(sql, "^\s*select\s+top\s+(\d+)\s+\*\s+from\s+([\w.]+)\s*$", RegexOptions.IgnoreCase)
            If Not query.Success Then Throw New NotSupportedException("Query not supported: " & sql)
            Dim table = Data.Tables(query.Groups(2).Value)
            If table Is Nothing Then Throw New DataException("Invalid object name '" & query.Groups(2).Value & "'.")
            Dim result = table.Clone()
            For Each row In table.Rows.Cast(Of DataRow)().Take(CInt(query.Groups(1).Value))
                result.ImportRow(row)
            Next
            Return result
        End Function
    End Class

    Public Class ISHSqlServerDS
        Inherits ISHDataSource

        Public Sub New(name As String)
            MyBase.New(name)
        End Sub
    End Class

    Public Class HID
        Private ReadOnly m_Value As String

        Public Sub New(value As String)
            m_Value = value
        End Sub

        Public Overrides Function ToString() As String
            Return m_Value
        End Function
    End Class

    Public Class XMLProject
        Public Shared Property ActiveProject As XMLProject

        Public ReadOnly Property DataSources As New List(Of ISHDataSource)
        Public Property DefaultDataSource As ISHDataSource
    End Class

End Namespace

Namespace ISH.XMLStructure.XMLDocument

    ''' <summary>
    ''' The document open in the host. ElementValues keeps what element data providers hand it,
    ''' by "HID/data point name".
    ''' </summary>
    Public Class XMLDoc
        Public Shared Property CurrentXMLDoc As XMLDoc

        Public Property GraphDoc As ISH2DEngine.ISHDocuments.GraphDocument
        Public ReadOnly Property ElementValues As New Dictionary(Of String, Object)
    End Class

End Namespace

Namespace ISH.ISH2DEngine.ISHDocuments

    Public Enum OverlayDrawModeCode
        Finished
        ModifyObject
        [New]
        NewWait
        PreModifyMove
    End Enum

    Public Class ExternalDrawObjectsEventArgs
        Inherits EventArgs

        Public Property OverlayDrawMode As OverlayDrawModeCode
    End Class

    ''' <summary>
    ''' The drawing of a document. It keeps the overlay handlers registered by name; no renderer
    ''' calls them here.
    ''' </summary>
    Public Class GraphDocument
        Public ReadOnly Property ExternalDrawObjectsDelegates As New Dictionary(Of String, EventHandler(Of ExternalDrawObjectsEventArgs))

        Public Sub SetExternalDrawObjectsDelegate(name As String, handler As EventHandler(Of ExternalDrawObjectsEventArgs), order As Integer)
            ExternalDrawObjectsDelegates(name) = handler
        End Sub
    End Class

End Namespace

Namespace ISH

    ''' <summary>
    ''' The host's log. ShowError also shows the error to the user there; here all three write
    ''' to standard error.
    ''' </summary>
    Public NotInheritable Class LogHandler
        Public Shared Sub LogError(source As Type, message As String, ex As Exception)
            Console.Error.WriteLine("ERROR " & source.Name & ": " & message & " " & ex?.Message)
        End Sub

        Public Shared Sub LogWarn(source As Type, message As String)
            Console.Error.WriteLine("WARN " & source.Name & ": " & message)
        End Sub

        Public Shared Sub ShowError(source As Type, message As String, ex As Exception)
            LogError(source, message, ex)
        End Sub
    End Class

    ''' <summary>
    ''' The host's Windows Forms data grid. CellFormat is CellFormatting with the grid as sender;
    ''' CategoryTree, the column chooser, stays empty here.
    ''' </summary>
    Public Class DataVisualizer
        Inherits DataGridView

        Public ReadOnly Property CategoryTree As New TreeView()

        Public Event CellFormat As DataGridViewCellFormattingEventHandler

        Protected Overrides Sub OnCellFormatting(e As DataGridViewCellFormattingEventArgs)
            MyBase.OnCellFormatting(e)
            RaiseEvent CellFormat(Me, e)
        End Sub
    End Class

End Namespace

Namespace ISH.PlugInLib

    Public Class PlugInManager
        Public ReadOnly Property ElementsDataProviders As New Dictionary(Of String, Object)
    End Class

End Namespace

Namespace ISH.XMLConfiguration

    ''' <summary>
    ''' The host's settings, as the host fills Properties.
    ''' </summary>
    Public NotInheritable Class PropertyService
        Public Shared ReadOnly Property Properties As New Dictionary(Of String, String)

        Public Shared Function [Get](key As String) As String
            Dim value As String = Nothing
            Return If(Properties.TryGetValue(key, value), value, "")
        End Function
    End Class

End Namespace
