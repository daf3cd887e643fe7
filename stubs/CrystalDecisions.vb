' Stand-in for Crystal Reports (a report renderer, not rebuilt here): only the types and members that the
' HR report classes name. A report loads its layout from the embedded resource that FullResourceName
' names, in the report class's own assembly. A layout is plain text, one line an entry:
' "Section <name>" in layout order, then "Parameter <name>".

Namespace CrystalDecisions.Shared

    ''' <summary>
    ''' ExportOptions has no members here, unlike the Crystal Reports class, which carries the
    ''' export format and destination settings.
    ''' </summary>
    Public Class ExportOptions
    End Class

    Public Class RequestContext
    End Class

    Public Interface IParameterField
        ReadOnly Property Name As String
    End Interface

End Namespace

Namespace CrystalDecisions.ReportSource

    Public Interface ICachedReport
        Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Property IsCacheable As Boolean
        Property ShareDBLogonInfo As Boolean
        Property CacheTimeOut As TimeSpan
        Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String
    End Interface

    Public Class CachedReportConstants
        Public Shared ReadOnly DEFAULT_TIMEOUT As TimeSpan = TimeSpan.FromHours(1)
    End Class

End Namespace

Namespace CrystalDecisions.CrystalReports.Engine

    ''' <summary>
    ''' ReportDocument has no members here, whereas the Crystal Reports ReportDocument loads,
    ''' parameterizes and exports reports.
    ''' </summary>
    Public Class ReportDocument
        Inherits System.ComponentModel.Component
    End Class

    Public Class Section
        Public Property Name As String
    End Class

    Public Class ParameterFieldDefinition
        Implements CrystalDecisions.Shared.IParameterField

        Public Property Name As String Implements CrystalDecisions.Shared.IParameterField.Name
    End Class

    Public Class ReportDefinition
        Public ReadOnly Property Sections As New List(Of Section)
    End Class

    Public Class DataDefinition
        Public ReadOnly Property ParameterFields As New List(Of ParameterFieldDefinition)
    End Class

    Public Class ReportClass
        Inherits ReportDocument

        Private _report As ReportDefinition
        Private _data As DataDefinition

        Public Overridable Property ResourceName As String
        Public Overridable Property NewGenerator As Boolean
        Public Overridable Property FullResourceName As String

        Public ReadOnly Property ReportDefinition As ReportDefinition
            Get
                Load()
                Return _report
            End Get
        End Property

        Public ReadOnly Property DataDefinition As DataDefinition
            Get
                Load()
                Return _data
            End Get
        End Property

        Private Sub Load()
            If _report IsNot Nothing Then Return
            Dim stream As IO.Stream = Me.GetType().Assembly.GetManifestResourceStream(FullResourceName)
            If stream Is Nothing Then Throw New IO.FileNotFoundException("Report layout not found: " & FullResourceName)
            Dim report As New ReportDefinition, data As New DataDefinition
            Using reader As New IO.StreamReader(stream)
                Do While reader.Peek() >= 0
                    Dim entry() As String = reader.ReadLine().Trim().Split(New Char() {" "c}, 2)
                    If entry.Length < 2 Then Continue Do
                    Select Case entry(0)
                        Case "Section" : report.Sections.Add(New Section With {.Name = entry(1)})
                        Case "Parameter" : data.ParameterFields.Add(New ParameterFieldDefinition With {.Name = entry(1)})
                    End Select
                Loop
            End Using
            _data = data
            _report = report
        End Sub
    End Class

End Namespace
