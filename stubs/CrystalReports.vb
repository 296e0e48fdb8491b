' Stand-in for Crystal Reports (CrystalDecisions.CrystalReports.Engine, CrystalDecisions.Shared and
' CrystalDecisions.Web), a report renderer that is not rebuilt here. It holds what the page gives a
' report (its file, selection formula, formula fields, parameter values and table logons), and its
' viewer renders that as plain HTML. Only the members that the page calls are here.
Imports System.Text.RegularExpressions
Imports System.Web.UI

Namespace CrystalDecisions.Shared

    Public Class ConnectionInfo
        Public Property ServerName As String
        Public Property DatabaseName As String
        Public Property UserID As String
        Public Property Password As String
        Public Property IntegratedSecurity As Boolean
    End Class

    Public Class TableLogOnInfo
        Public Property ConnectionInfo As New ConnectionInfo
    End Class

End Namespace

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class FormulaFieldDefinition
        Public Property Name As String
        Public Property Text As String = ""
    End Class

    Public Class FormulaFieldDefinitions
        Inherits List(Of FormulaFieldDefinition)
        ' Names that a report file declares, one a line; a blank placeholder declares none and
        ' takes any name.
        Friend Declared As New List(Of String)

        Default Public Overloads ReadOnly Property Item(name As String) As FormulaFieldDefinition
            Get
                Dim field = Find(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
                If field Is Nothing Then
                    If Declared.Count > 0 AndAlso Not Declared.Exists(Function(d) String.Equals(d, name, StringComparison.OrdinalIgnoreCase)) Then
                        Throw New Exception("Invalid index. (Exception from HRESULT: 0x8002000B (DISP_E_BADINDEX))")
                    End If
                    ' A name not yet in the list is added as a new field here, whereas Crystal
                    ' Reports only holds the fields that the report defines.
                    field = New FormulaFieldDefinition With {.Name = name}
                    Add(field)
                End If
                Return field
            End Get
        End Property
    End Class

    Public Class DataDefinition
        Public ReadOnly Property FormulaFields As New FormulaFieldDefinitions
    End Class

    Public Class Table
        Public Property Name As String
        Public Property LogOnInfo As New CrystalDecisions.Shared.TableLogOnInfo

        Public Sub ApplyLogOnInfo(info As CrystalDecisions.Shared.TableLogOnInfo)
            LogOnInfo = info
        End Sub
    End Class

    Public Class Tables
        Inherits List(Of Table)
    End Class

    Public Class Database
        Public ReadOnly Property Tables As New Tables
    End Class

    Public Class ReportDocument
        Implements IDisposable

        Public Property FileName As String
        Public Property RecordSelectionFormula As String = ""
        Public ReadOnly Property DataDefinition As New DataDefinition
        Public ReadOnly Property ParameterValues As New Dictionary(Of String, Object)
        Private ReadOnly _database As New Database

        ''' <summary>
        ''' Reads the file as plain text, one formula name a line, whereas Crystal Reports loads a
        ''' compiled report file with its own tables and fields.
        ''' </summary>
        Public Sub Load(filename As String)
            If Not File.Exists(filename) Then
                Throw New Exception("Load report failed.")
            End If
            Me.FileName = filename
            DataDefinition.FormulaFields.Declared.AddRange(File.ReadAllLines(filename).Where(Function(l) l.Trim() <> "").Select(Function(l) l.Trim()))
        End Sub

        Public Sub SetParameterValue(name As String, value As Object)
            ParameterValues(name) = value
        End Sub

        ' A blank placeholder holds no tables: they are the ones that the selection formula names.
        Public ReadOnly Property Database As Database
            Get
                ' Tables come from the {Table.Field} names in the selection formula, not from the
                ' report file as in Crystal Reports.
                For Each m As Match In Regex.Matches(RecordSelectionFormula, "\{(\w+)\.\w+\}")
                    Dim name = m.Groups(1).Value
                    If Not _database.Tables.Exists(Function(t) String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase)) Then
                        _database.Tables.Add(New Table With {.Name = name})
                    End If
                Next
                Return _database
            End Get
        End Property

        Public ReadOnly Property HasRecords As Boolean
            Get
                ' True once any file is loaded, whereas Crystal Reports checks whether the
                ' report's data actually has rows.
                Return FileName IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Empty here, whereas Crystal Reports releases the report's resources.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace CrystalDecisions.Web

    Public Class CrystalReportViewer
        Inherits System.Web.UI.WebControls.WebControl

        Public Property ReportSource As Object
        Public Property HasCrystalLogo As Boolean = True
        Public Property HasToggleGroupTreeButton As Boolean = True

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            Dim report = TryCast(ReportSource, CrystalDecisions.CrystalReports.Engine.ReportDocument)
            If report Is Nothing OrElse Not Visible Then Return
            Dim e = Function(s As Object) HttpUtility.HtmlEncode(Convert.ToString(s))
            writer.Write("<div id=""" & ClientID & """ class=""report-viewer"">")
            writer.Write("<h3 class=""report-file"">" & e(Path.GetFileName(report.FileName)) & "</h3>")
            writer.Write("<p class=""selection-formula"">" & e(report.RecordSelectionFormula) & "</p><table class=""formula-fields"">")
            For Each field In report.DataDefinition.FormulaFields
                writer.Write("<tr><th>" & e(field.Name) & "</th><td>" & e(field.Text) & "</td></tr>")
            Next
            writer.Write("</table><table class=""parameters"">")
            For Each p In report.ParameterValues
                writer.Write("<tr><th>" & e(p.Key) & "</th><td>" & e(p.Value) & "</td></tr>")
            Next
            writer.Write("</table><table class=""tables"">")
            For Each t In report.Database.Tables
                writer.Write("<tr><th>" & e(t.Name) & "</th><td>" & e(t.LogOnInfo.ConnectionInfo.ServerName) & "</td><td>" & e(t.LogOnInfo.ConnectionInfo.DatabaseName) & "</td></tr>")
            Next
            writer.Write("</table></div>")
        End Sub
    End Class

End Namespace
