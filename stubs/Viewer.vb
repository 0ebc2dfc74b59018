' Stand-in for the Crystal Reports ActiveX viewer (AxCrystalActiveXReportViewerLib105): a WinForms control, not an AxHost.
' It shows the pages that the engine stand-in lays out (CRAXDRT.Report.FormatPages), one view for
' the report and one for each drill, under a toolbar whose buttons raise the viewer's events.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.IO
Imports Page = CRAXDRT.Output.Page
Imports PageItem = CRAXDRT.Output.PageItem

Namespace AxCrystalActiveXReportViewerLib105

    ' The event arguments. A handler that sets useDefault to False stops the viewer's own action.

    Public Class _ICRViewerEvents_CloseButtonClickedEvent : Public useDefault As Boolean : End Class
    Public Class _ICRViewerEvents_DownloadFinishedEvent : Public loadingType As Integer : End Class
    Public Class _ICRViewerEvents_DownloadStartedEvent : Public loadingType As Integer : End Class
    Public Class _ICRViewerEvents_DrillOnGraphEvent : Public useDefault As Boolean : End Class
    Public Class _ICRViewerEvents_DrillOnGroupEvent : Public groupName As String : Public useDefault As Boolean : End Class
    Public Class _ICRViewerEvents_DrillOnSubreportEvent : Public subreportName As String : Public useDefault As Boolean : End Class
    Public Class _ICRViewerEvents_FirstPageButtonClickedEvent : Public useDefault As Boolean : End Class
    Public Class _ICRViewerEvents_LastPageButtonClickedEvent : Public useDefault As Boolean : End Class
    Public Class _ICRViewerEvents_NextPageButtonClickedEvent : Public useDefault As Boolean : End Class
    Public Class _ICRViewerEvents_GoToPageNClickedEvent : Public pageNumber As Integer : Public useDefault As Boolean : End Class
    Public Class _ICRViewerEvents_PrevPageButtonClickedEvent : Public useDefault As Boolean : End Class
    Public Class _ICRViewerEvents_OnReportSourceErrorEvent : Public errorCode As Integer : Public errorMsg As String : Public useDefault As Boolean : End Class
    Public Class _ICRViewerEvents_PrintButtonClickedEvent : Public useDefault As Boolean : End Class
    Public Class _ICRViewerEvents_RefreshButtonClickedEvent : Public useDefault As Boolean : End Class
    Public Class _ICRViewerEvents_StopButtonClickedEvent : Public useDefault As Boolean : End Class
    Public Class _ICRViewerEvents_ZoomLevelChangedEvent : Public zoomLevel As Integer : End Class
    Public Class _ICRViewerEvents_SearchButtonClickedEvent : Public searchText As String : Public useDefault As Boolean : End Class

    ''' <summary>
    ''' The viewer: a toolbar, a tab strip with a tab for each view (shown while DisplayTabs is set)
    ''' and the active view's current page, white on grey in a scrolling panel. View 1 is the report;
    ''' each drill on a group or a subreport opens another. Nothing runs in the background: reading
    ''' and laying out happen inside ViewReport, RefreshEx and the drill.
    ''' </summary>
    Public Class AxCrystalActiveXReportViewer
        Inherits UserControl
        Implements ISupportInitialize

        Public Event CloseButtonClicked(ByVal sender As Object, ByVal e As _ICRViewerEvents_CloseButtonClickedEvent)
        Public Event DownloadFinished(ByVal sender As Object, ByVal e As _ICRViewerEvents_DownloadFinishedEvent)
        Public Event DownloadStarted(ByVal sender As Object, ByVal e As _ICRViewerEvents_DownloadStartedEvent)
        ''' <summary>Never raised: the report files have no graphs.</summary>
        Public Event DrillOnGraph(ByVal sender As Object, ByVal e As _ICRViewerEvents_DrillOnGraphEvent)
        Public Event DrillOnGroup(ByVal sender As Object, ByVal e As _ICRViewerEvents_DrillOnGroupEvent)
        Public Event DrillOnSubreport(ByVal sender As Object, ByVal e As _ICRViewerEvents_DrillOnSubreportEvent)
        Public Event FirstPageButtonClicked(ByVal sender As Object, ByVal e As _ICRViewerEvents_FirstPageButtonClickedEvent)
        Public Event LastPageButtonClicked(ByVal sender As Object, ByVal e As _ICRViewerEvents_LastPageButtonClickedEvent)
        Public Event NextPageButtonClicked(ByVal sender As Object, ByVal e As _ICRViewerEvents_NextPageButtonClickedEvent)
        Public Event GoToPageNClicked(ByVal sender As Object, ByVal e As _ICRViewerEvents_GoToPageNClickedEvent)
        Public Event PrevPageButtonClicked(ByVal sender As Object, ByVal e As _ICRViewerEvents_PrevPageButtonClickedEvent)
        Public Event OnReportSourceError(ByVal sender As Object, ByVal e As _ICRViewerEvents_OnReportSourceErrorEvent)
        Public Event PrintButtonClicked(ByVal sender As Object, ByVal e As _ICRViewerEvents_PrintButtonClickedEvent)
        Public Event RefreshButtonClicked(ByVal sender As Object, ByVal e As _ICRViewerEvents_RefreshButtonClickedEvent)
        Public Event StopButtonClicked(ByVal sender As Object, ByVal e As _ICRViewerEvents_StopButtonClickedEvent)
        Public Event ZoomLevelChanged(ByVal sender As Object, ByVal e As _ICRViewerEvents_ZoomLevelChangedEvent)
        Public Event SearchButtonClicked(ByVal sender As Object, ByVal e As _ICRViewerEvents_SearchButtonClickedEvent)

        ''' <summary>The pages of a report, or of one of its groups when Group is set, and the page
        ''' shown (0-based).</summary>
        Private Class View
            Public Source As CRAXDRT.Report
            Public Group As Object
            Public Pages As List(Of Page)
            Public Index As Integer
        End Class

        Private Class PageBox
            Inherits Control
            Public Sub New()
                DoubleBuffered = True
                SetStyle(ControlStyles.Selectable, True)
                TabStop = True
                BackColor = Color.White
            End Sub
        End Class

        Private ReadOnly mViews As New List(Of View)
        Private mActive As Integer = -1
        Private mZoom As Integer = 100
        Private mDpi As Single
        Private mBusy As Boolean
        ''' <summary>An error text shown in place of the page until the next page is shown.</summary>
        Private mMessage As String
        ''' <summary>The last text searched for; the items that contain it are highlighted.</summary>
        Private mFound As String
        ''' <summary>Set while the code itself changes the tabs or the zoom box.</summary>
        Private mSetting As Boolean
        Private mDisplayTabs, mNavigationEnabled, mSearchEnabled As Boolean
        Private ReadOnly mTools As New ToolStrip With {.Dock = DockStyle.Top, .GripStyle = ToolStripGripStyle.Hidden}
        Private ReadOnly mTabs As New TabControl With {.Dock = DockStyle.Top, .Height = 24, .Visible = False}
        Private ReadOnly mPanel As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True, .AutoScrollMargin = New Size(10, 10), .BackColor = Color.Gray}
        Private ReadOnly mPage As New PageBox
        Private ReadOnly mPageText As New ToolStripTextBox With {.Name = "PageNumber"}
        Private ReadOnly mPageCount As New ToolStripLabel
        Private ReadOnly mSearchText As New ToolStripTextBox With {.Name = "SearchText"}
        Private ReadOnly mZoomBox As New ToolStripComboBox With {.Name = "Zoom", .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 60}
        Private ReadOnly mNavigation As New List(Of ToolStripItem), mSearch As New List(Of ToolStripItem)

        Public Sub New()
            Button("CloseView", "Close View", Function() New _ICRViewerEvents_CloseButtonClickedEvent, Sub(a) RaiseEvent CloseButtonClicked(Me, a), Sub(a) CloseView())
            Button("Print", "Print", Function() New _ICRViewerEvents_PrintButtonClickedEvent, Sub(a) RaiseEvent PrintButtonClicked(Me, a), Sub(a) PrintFromButton())
            Button("Refresh", "Refresh", Function() New _ICRViewerEvents_RefreshButtonClickedEvent, Sub(a) RaiseEvent RefreshButtonClicked(Me, a), Sub(a) RefreshEx(False))
            mTools.Items.Add(New ToolStripSeparator)
            mNavigation.Add(Button("FirstPage", "|<", Function() New _ICRViewerEvents_FirstPageButtonClickedEvent, Sub(a) RaiseEvent FirstPageButtonClicked(Me, a), Sub(a) ShowFirstPage()))
            mNavigation.Add(Button("PrevPage", "<", Function() New _ICRViewerEvents_PrevPageButtonClickedEvent, Sub(a) RaiseEvent PrevPageButtonClicked(Me, a), Sub(a) ShowPreviousPage()))
            mTools.Items.AddRange({mPageText, mPageCount})
            mNavigation.AddRange({mPageText, mPageCount})
            Dim go As ToolStripButton = Button("GoToPage", "Go", Function() New _ICRViewerEvents_GoToPageNClickedEvent With {.pageNumber = CInt(Val(mPageText.Text))},
                                               Sub(a) RaiseEvent GoToPageNClicked(Me, a), Sub(a) ShowNthPage(a.pageNumber))
            mNavigation.Add(go)
            mNavigation.Add(Button("NextPage", ">", Function() New _ICRViewerEvents_NextPageButtonClickedEvent, Sub(a) RaiseEvent NextPageButtonClicked(Me, a), Sub(a) ShowNextPage()))
            mNavigation.Add(Button("LastPage", ">|", Function() New _ICRViewerEvents_LastPageButtonClickedEvent, Sub(a) RaiseEvent LastPageButtonClicked(Me, a), Sub(a) ShowLastPage()))
            mTools.Items.Add(New ToolStripSeparator)
            Button("Stop", "Stop", Function() New _ICRViewerEvents_StopButtonClickedEvent, Sub(a) RaiseEvent StopButtonClicked(Me, a), Sub(a) mBusy = False)
            mTools.Items.Add(mSearchText)
            Dim find As ToolStripButton = Button("Search", "Find", Function() New _ICRViewerEvents_SearchButtonClickedEvent With {.searchText = mSearchText.Text},
                                                 Sub(a) RaiseEvent SearchButtonClicked(Me, a), Sub(a) FindText(a.searchText))
            mSearch.AddRange({mSearchText, find})
            ' Mono sizes a text box in a tool strip to its text, Width aside.
            mPageText.Control.MinimumSize = New Size(40, 0)
            mSearchText.Control.MinimumSize = New Size(100, 0)
            mTools.Items.Add(New ToolStripSeparator)
            mZoomBox.Items.AddRange({"25%", "50%", "75%", "100%", "150%", "200%"})
            mZoomBox.SelectedIndex = 3
            mTools.Items.Add(mZoomBox)
            EnableNavigationControls = True
            EnableSearchControl = True

            AddHandler mPageText.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then go.PerformClick()
            AddHandler mSearchText.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then find.PerformClick()
            AddHandler mZoomBox.SelectedIndexChanged, AddressOf ZoomBoxChanged
            AddHandler mTabs.SelectedIndexChanged, Sub() If Not mSetting AndAlso mTabs.SelectedIndex >= 0 Then ShowView(mTabs.SelectedIndex)
            AddHandler mPanel.Resize, Sub() Arrange()
            AddHandler mPage.Paint, AddressOf PaintPage
            AddHandler mPage.MouseDown, Sub() mPage.Focus()
            AddHandler mPage.MouseMove, Sub(s, e) mPage.Cursor = If(ItemAt(e.Location) Is Nothing, Cursors.Default, Cursors.Hand)
            AddHandler mPage.MouseDoubleClick, AddressOf PageDoubleClick
            ' Keys pressed in any part of the viewer reach the viewer's own PreviewKeyDown.
            For Each c As Control In {mTools, mTabs, mPanel, mPage, mPageText.Control, mSearchText.Control, mZoomBox.Control}
                AddHandler c.PreviewKeyDown, Sub(s, e) OnPreviewKeyDown(e)
            Next
            ' Mono's ToolStripControlHost disposes its control from the finalizer thread, which
            ' fails once the display is closed; disposing the viewer disposes them anyway.
            For Each h As ToolStripControlHost In {mPageText, mSearchText, mZoomBox}
                GC.SuppressFinalize(h)
            Next

            mPanel.Controls.Add(mPage)
            Controls.AddRange({mPanel, mTabs, mTools})
            Display(True)
        End Sub

        ''' <summary>A toolbar button. A click raises its event with useDefault True, then does the
        ''' button's own action unless a handler turned useDefault off.</summary>
        Private Function Button(ByVal Name As String, ByVal Text As String, ByVal NewArgs As Func(Of Object), ByVal Raise As Action(Of Object), ByVal Action As Action(Of Object)) As ToolStripButton
            Dim b As New ToolStripButton(Text) With {.Name = Name, .ToolTipText = Name}
            AddHandler b.Click, Sub()
                                    Dim a As Object = NewArgs()
                                    a.useDefault = True
                                    Raise(a)
                                    If a.useDefault Then Action(a)
                                End Sub
            mTools.Items.Add(b)
            Return b
        End Function

        ''' <summary>The print button's own action; an engine error is reported as a source error.</summary>
        Private Sub PrintFromButton()
            Try
                PrintReport()
            Catch ex As Exception
                SourceError(Err.Number, Err.Description)
            End Try
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ''' <summary>Kept for the designer's code; the stand-in has no saved state (Nothing).</summary>
        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property OcxState As AxHost.State

        ''' <summary>The CRAXDRT.Report that ViewReport shows.</summary>
        Public Property ReportSource As Object

        Public Property EnableNavigationControls As Boolean
            Get
                Return mNavigationEnabled
            End Get
            Set(ByVal Value As Boolean)
                mNavigationEnabled = Value
                mNavigation.ForEach(Sub(i) i.Enabled = Value)
            End Set
        End Property

        Public Property EnableSearchControl As Boolean
            Get
                Return mSearchEnabled
            End Get
            Set(ByVal Value As Boolean)
                mSearchEnabled = Value
                mSearch.ForEach(Sub(i) i.Enabled = Value)
            End Set
        End Property

        Public Property DisplayTabs As Boolean
            Get
                Return mDisplayTabs
            End Get
            Set(ByVal Value As Boolean)
                mDisplayTabs = Value
                mTabs.Visible = Value
            End Set
        End Property

        Public ReadOnly Property ViewCount As Integer
            Get
                Return mViews.Count
            End Get
        End Property

        ''' <summary>1 for the report's own view, 2, 3, ... for the views opened by drilling; 0
        ''' before any view.</summary>
        Public ReadOnly Property ActiveViewIndex As Integer
            Get
                Return mActive + 1
            End Get
        End Property

        Private Function ActiveView() As View
            Return If(mActive < 0, Nothing, mViews(mActive))
        End Function

        ''' <summary>True only while ViewReport or RefreshEx runs (or until Stop is clicked).</summary>
        Public Function IsBusy() As Boolean
            Return mBusy
        End Function

        ''' <summary>Reads and lays out ReportSource and shows its first page in a single view,
        ''' between DownloadStarted and DownloadFinished; a failure raises OnReportSourceError.</summary>
        Public Sub ViewReport()
            mBusy = True
            Try
                mViews.Clear()
                mSetting = True
                mTabs.TabPages.Clear()
                mSetting = False
                mActive = -1
                Display(True)
                OpenView(ReportSource, Nothing)
            Finally
                mBusy = False
            End Try
        End Sub

        ''' <summary>Discards the report's saved data, reads the records again
        ''' and lays every view out anew, keeping each view's page where it still exists. The flag
        ''' is accepted for the viewer's signature and not used.</summary>
        Public Sub RefreshEx(ByVal Flag As Boolean)
            If mViews.Count = 0 Then
                ViewReport()
                Return
            End If
            mBusy = True
            Try
                mViews(0).Source.DiscardSavedData()
                RaiseEvent DownloadStarted(Me, New _ICRViewerEvents_DownloadStartedEvent With {.loadingType = 1})
                For Each v In mViews
                    Dim pages = Lay(v.Source, v.Group)
                    If pages Is Nothing Then Return
                    v.Pages = pages
                    v.Index = Math.Min(v.Index, pages.Count - 1)
                Next
                mMessage = Nothing
                Display(False)
                RaiseEvent DownloadFinished(Me, New _ICRViewerEvents_DownloadFinishedEvent With {.loadingType = 1})
            Finally
                mBusy = False
            End Try
        End Sub

        ''' <summary>Shows the view of Source (or of its Group) when one is open, else lays it out
        ''' and opens it as the last view, between DownloadStarted and DownloadFinished.</summary>
        Private Sub OpenView(ByVal Source As Object, ByVal Group As Object)
            Dim i As Integer = mViews.FindIndex(Function(v) v.Source Is Source AndAlso Object.Equals(v.Group, Group))
            If i >= 0 Then
                ShowView(i)
                Return
            End If
            RaiseEvent DownloadStarted(Me, New _ICRViewerEvents_DownloadStartedEvent With {.loadingType = 1})
            Dim pages = Lay(Source, Group)
            If pages Is Nothing Then Return
            mViews.Add(New View With {.Source = Source, .Group = Group, .Pages = pages})
            mSetting = True
            mTabs.TabPages.Add(If(Group Is Nothing, CStr(Source.ReportTitle), CStr(Group)))
            mSetting = False
            ShowView(mViews.Count - 1)
            RaiseEvent DownloadFinished(Me, New _ICRViewerEvents_DownloadFinishedEvent With {.loadingType = 1})
        End Sub

        ''' <summary>The pages of a report or of one of its groups; Nothing when the engine fails,
        ''' after OnReportSourceError.</summary>
        Private Function Lay(ByVal Source As Object, ByVal Group As Object) As List(Of Page)
            Dim number As Integer, description As String
            Try
                Return CType(Source, CRAXDRT.Report).FormatPages(Group)
            Catch ex As Exception
                number = Err.Number
                description = Err.Description
            End Try
            Err.Clear()
            SourceError(number, description)
            Return Nothing
        End Function

        ''' <summary>Raises OnReportSourceError; unless a handler turns useDefault off, the message
        ''' is shown in place of the page.</summary>
        Private Sub SourceError(ByVal Number As Integer, ByVal Description As String)
            Dim a As New _ICRViewerEvents_OnReportSourceErrorEvent With {.errorCode = Number, .errorMsg = Description, .useDefault = True}
            RaiseEvent OnReportSourceError(Me, a)
            If a.useDefault Then
                mMessage = a.errorMsg
                Display(True)
            End If
        End Sub

        Private Sub ShowView(ByVal Index As Integer)
            mActive = Index
            mSetting = True
            mTabs.SelectedIndex = Index
            mSetting = False
            mMessage = Nothing
            Display(True)
        End Sub

        ''' <summary>Closes the active view and shows the one before it; view 1 stays.</summary>
        Private Sub CloseView()
            If mActive < 1 Then Return
            mViews.RemoveAt(mActive)
            mSetting = True
            mTabs.TabPages.RemoveAt(mActive)
            mSetting = False
            ShowView(mActive - 1)
        End Sub

        ''' <summary>The active view's page number, from 1; 0 before any view.</summary>
        Public Function GetCurrentPageNumber() As Integer
            Dim v As View = ActiveView()
            Return If(v Is Nothing, 0, v.Index + 1)
        End Function

        ''' <summary>Shows page PageNumber of the active view, kept within its pages.</summary>
        Public Sub ShowNthPage(ByVal PageNumber As Integer)
            Dim v As View = ActiveView()
            If v Is Nothing Then Return
            v.Index = Math.Max(0, Math.Min(v.Pages.Count, PageNumber) - 1)
            mMessage = Nothing
            Display(True)
        End Sub

        Public Sub ShowFirstPage()
            ShowNthPage(1)
        End Sub

        Public Sub ShowPreviousPage()
            ShowNthPage(GetCurrentPageNumber() - 1)
        End Sub

        Public Sub ShowNextPage()
            ShowNthPage(GetCurrentPageNumber() + 1)
        End Sub

        Public Sub ShowLastPage()
            ShowNthPage(Integer.MaxValue)
        End Sub

        ''' <summary>Shows the next page of the active view, after the current one and around,
        ''' with an item that contains Text, scrolled to that item.</summary>
        Private Sub FindText(ByVal Text As String)
            Dim v As View = ActiveView()
            If v Is Nothing OrElse Text = "" Then Return
            mFound = Text
            For k As Integer = 1 To v.Pages.Count
                Dim i As Integer = (v.Index + k) Mod v.Pages.Count
                Dim hit As PageItem = v.Pages(i).Items.FirstOrDefault(Function(it) InStr(it.Text, Text) > 0)
                If hit IsNot Nothing Then
                    ShowNthPage(i + 1)
                    mPanel.AutoScrollPosition = New Point(0, Math.Max(0, CInt(hit.Top * Factor()) - 100))
                    Arrange()
                    Return
                End If
            Next
            mFound = Nothing
        End Sub

        ''' <summary>Prints the report through the engine.</summary>
        Public Sub PrintReport()
            CType(ReportSource, CRAXDRT.IReport).PrintOut(False)
        End Sub

        ''' <summary>Sets the zoom in percent and redraws, without ZoomLevelChanged.</summary>
        Public Sub Zoom(ByVal ZoomLevel As Integer)
            If ZoomLevel <= 0 Then Return
            mZoom = ZoomLevel
            mSetting = True
            mZoomBox.SelectedIndex = mZoomBox.Items.IndexOf(ZoomLevel & "%")
            mSetting = False
            Display(False)
        End Sub

        Private Sub ZoomBoxChanged(ByVal sender As Object, ByVal e As EventArgs)
            If mSetting OrElse mZoomBox.SelectedIndex < 0 Then Return
            mZoom = CInt(Val(mZoomBox.Text))
            Display(False)
            RaiseEvent ZoomLevelChanged(Me, New _ICRViewerEvents_ZoomLevelChangedEvent With {.zoomLevel = mZoom})
        End Sub

        ''' <summary>Pixels per twip: 1440 twips to the inch at the screen's resolution, times the zoom.</summary>
        Private Function Factor() As Single
            If mDpi = 0 Then
                Using g As Graphics = CreateGraphics()
                    mDpi = g.DpiX
                End Using
            End If
            Return mDpi / 1440 * mZoom / 100
        End Function

        ''' <summary>Sizes the page to the active view's paper (Letter without one) and the zoom,
        ''' updates the page number box and repaints, at the top of the page when Top is set.</summary>
        Private Sub Display(ByVal Top As Boolean)
            Dim v As View = ActiveView()
            mPageText.Text = If(v Is Nothing, "", CStr(v.Index + 1))
            mPageCount.Text = If(v Is Nothing, "", "of " & v.Pages.Count)
            Dim s As Size = If(v Is Nothing, New Size(12240, 15840), v.Source.PageSize())
            Dim f As Single = Factor()
            mPage.Size = New Size(CInt(s.Width * f), CInt(s.Height * f))
            If Top Then mPanel.AutoScrollPosition = Point.Empty
            Arrange()
            mPage.Invalidate()
        End Sub

        ''' <summary>Centres the page across the panel, 10 pixels from the top.</summary>
        Private Sub Arrange()
            Dim x As Integer = Math.Max(10, (mPanel.ClientSize.Width - mPage.Width) \ 2)
            mPage.Location = New Point(x + mPanel.AutoScrollPosition.X, 10 + mPanel.AutoScrollPosition.Y)
        End Sub

        Private Function Box(ByVal Item As PageItem, ByVal f As Single) As RectangleF
            Return New RectangleF(Item.Left * f, Item.Top * f, Item.Width * f, Item.Height * f)
        End Function

        Private Sub PaintPage(ByVal sender As Object, ByVal e As PaintEventArgs)
            Dim g As Graphics = e.Graphics
            Dim f As Single = Factor()
            Dim v As View = ActiveView()
            Using font As New Font(FontFamily.GenericSansSerif, 9.0F * mZoom / 100), fmt As New StringFormat(StringFormatFlags.NoWrap)
                If mMessage IsNot Nothing Then
                    g.DrawString(mMessage, font, Brushes.DarkRed, New RectangleF(720 * f, 720 * f, mPage.Width - 1440 * f, mPage.Height - 1440 * f))
                    Return
                End If
                If v Is Nothing Then Return
                fmt.Trimming = StringTrimming.Character
                For Each it In v.Pages(v.Index).Items
                    Dim r As RectangleF = Box(it, f)
                    If it.Text IsNot Nothing Then
                        If mFound <> "" AndAlso InStr(it.Text, mFound) > 0 Then g.FillRectangle(Brushes.Yellow, r)
                        g.DrawString(it.Text, font, Brushes.Black, New RectangleF(r.X, r.Y, r.Width, Math.Max(r.Height, font.GetHeight(g))), fmt)
                        Continue For
                    End If
                    ' A picture: an Image, the bytes of an image file, or nothing but its frame.
                    Dim img As Image = TryCast(it.Picture, Image)
                    If img Is Nothing AndAlso TypeOf it.Picture Is Byte() Then
                        Try
                            img = Image.FromStream(New MemoryStream(CType(it.Picture, Byte())))
                        Catch ex As Exception
                        End Try
                    End If
                    If img Is Nothing Then
                        g.DrawRectangle(Pens.Gray, r.X, r.Y, r.Width, r.Height)
                    Else
                        g.DrawImage(img, r)
                        If img IsNot it.Picture Then img.Dispose()
                    End If
                Next
            End Using
        End Sub

        ''' <summary>The item with something to drill into at a point of the page, if any.</summary>
        Private Function ItemAt(ByVal p As Point) As PageItem
            Dim v As View = ActiveView()
            If v Is Nothing OrElse mMessage IsNot Nothing Then Return Nothing
            Dim f As Single = Factor()
            Return v.Pages(v.Index).Items.LastOrDefault(Function(i) i.Drill IsNot Nothing AndAlso Box(i, f).Contains(p))
        End Function

        ''' <summary>A subreport's lines open a view of the subreport; a group header opens a view
        ''' of that group of the active view's report.</summary>
        Private Sub PageDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs)
            Dim it As PageItem = ItemAt(e.Location)
            If it Is Nothing Then Return
            If TypeOf it.Drill Is CRAXDRT.Report Then
                Dim a As New _ICRViewerEvents_DrillOnSubreportEvent With {.subreportName = it.Drill.ReportTitle, .useDefault = True}
                RaiseEvent DrillOnSubreport(Me, a)
                If a.useDefault Then OpenView(it.Drill, Nothing)
            Else
                Dim source As CRAXDRT.Report = ActiveView().Source
                Dim a As New _ICRViewerEvents_DrillOnGroupEvent With {.groupName = CStr(it.Drill), .useDefault = True}
                RaiseEvent DrillOnGroup(Me, a)
                If a.useDefault Then OpenView(source, it.Drill)
            End If
        End Sub
    End Class

End Namespace
