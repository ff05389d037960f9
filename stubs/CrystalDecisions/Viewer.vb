' Stand-in for the Crystal Reports runtime (plain text rendering), written for this project.
' Namespace CrystalDecisions.Windows.Forms: the viewer control TCrystalWindow shows. It shows the
' report's plain rendering in a read-only text box under a small tool bar; its Refresh button
' raises ReportRefresh, refreshes the report and shows it again.

Imports System.Drawing
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.Windows.Forms

    Public Enum ToolPanelViewType
        GroupTree
    End Enum

    Public Class ViewerEventArgs
        Inherits EventArgs
    End Class

    Public Delegate Sub RefreshEventHandler(ByVal source As Object, ByVal e As ViewerEventArgs)

    Public Class CrystalReportViewer
        Inherits UserControl

        Private ReadOnly m_ToolBar As New ToolStrip
        Private ReadOnly m_RefreshButton As New ToolStripButton("Refresh")
        Private ReadOnly m_Text As New TextBox
        Private m_ReportSource As Object

        Public Event ReportRefresh As RefreshEventHandler

        Public Sub New()
            m_Text.Multiline = True
            m_Text.ReadOnly = True
            m_Text.WordWrap = False
            m_Text.ScrollBars = ScrollBars.Both
            m_Text.Font = New Font(FontFamily.GenericMonospace, 9)
            m_Text.Dock = DockStyle.Fill
            m_Text.Name = "ReportText"
            m_RefreshButton.Name = "RefreshButton"
            AddHandler m_RefreshButton.Click, Sub(sender, e) RefreshReport()
            m_ToolBar.Items.Add(m_RefreshButton)
            m_ToolBar.Dock = DockStyle.Top
            Controls.Add(m_Text)
            Controls.Add(m_ToolBar)
        End Sub

        ''' <summary>
        ''' These flags only keep their value in this stub and change nothing on screen, unlike the
        ''' real CrystalReportViewer, which hides the matching tool bar buttons, logo and panel
        ''' button when they are set to False.
        ''' </summary>
        Public Property ShowExportButton As Boolean = True
        Public Property ShowCloseButton As Boolean = True
        Public Property ShowGotoPageButton As Boolean = True
        Public Property ShowGroupTreeButton As Boolean = True
        Public Property ShowPageNavigateButtons As Boolean = True
        Public Property ShowPrintButton As Boolean = True
        Public Property ShowTextSearchButton As Boolean = True
        Public Property ShowZoomButton As Boolean = True
        Public Property ShowLogo As Boolean = True
        Public Property ShowParameterPanelButton As Boolean = True
        Public Property ToolPanelView As ToolPanelViewType = ToolPanelViewType.GroupTree
        Public Property ReuseParameterValuesOnRefresh As Boolean

        Public Property ShowRefreshButton As Boolean
            Get
                Return m_RefreshButton.Visible
            End Get
            Set(ByVal value As Boolean)
                m_RefreshButton.Visible = value
            End Set
        End Property

        ''' <summary>Parameter values the viewer applies to the report after each refresh.</summary>
        Public ReadOnly Property ParameterFieldInfo As New ParameterFields

        ''' <summary>The ReportDocument shown.</summary>
        Public Property ReportSource As Object
            Get
                Return m_ReportSource
            End Get
            Set(ByVal value As Object)
                m_ReportSource = value
                ShowReport()
            End Set
        End Property

        Private Sub ShowReport()
            Dim document = TryCast(m_ReportSource, ReportDocument)
            If document Is Nothing Then
                m_Text.Text = ""
            Else
                Try
                    m_Text.Text = document.RenderText().Replace(ControlChars.CrLf, ControlChars.Lf).Replace(ControlChars.Lf, ControlChars.CrLf)
                Catch ex As InvalidOperationException
                    m_Text.Text = ex.Message
                End Try
            End If
        End Sub

        ''' <summary>
        ''' What the Refresh button does: raises ReportRefresh, refreshes the report (keeping its
        ''' parameter values when ReuseParameterValuesOnRefresh is set), applies ParameterFieldInfo
        ''' and shows the report again.
        ''' </summary>
        Private Sub RefreshReport()
            Dim e As New ViewerEventArgs
            ' The real ViewerEventArgs carries a Handled flag that lets a handler stop the
            ' viewer's own refresh; this stub's arguments have none, so the refresh below runs
            ' after every handler.
            RaiseEvent ReportRefresh(Me, e)
            Dim document = TryCast(m_ReportSource, ReportDocument)
            If document Is Nothing Then Return
            Try
                Dim kept As New Dictionary(Of ParameterFieldDefinition, ParameterValues)
                If ReuseParameterValuesOnRefresh Then
                    For Each p As ParameterFieldDefinition In document.DataDefinition.ParameterFields
                        kept(p) = p.CurrentValues
                    Next
                End If
                document.Refresh()
                For Each pair In kept
                    pair.Key.ApplyCurrentValues(pair.Value)
                Next
                For Each field As ParameterField In ParameterFieldInfo
                    For Each p As ParameterFieldDefinition In document.DataDefinition.ParameterFields
                        If field.HasCurrentValue AndAlso String.Equals(p.Name, field.Name, StringComparison.OrdinalIgnoreCase) Then
                            p.ApplyCurrentValues(field.CurrentValues)
                        End If
                    Next
                Next
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, "Refresh")
            End Try
            ShowReport()
        End Sub
    End Class

End Namespace
