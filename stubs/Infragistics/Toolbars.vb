' Stand-in for Infragistics' commercial toolbar control (Infragistics.Win / Infragistics.Win.UltraWinToolbars):
' only the types and members frmUpdate.Designer.vb uses. The tools of each toolbar are shown as buttons
' (captions and tooltips from the manager's tools) in the dock area of the toolbar's DockedPosition, a
' ControlContainerTool shows its control there, and a click raises ToolClick with the tool.

Namespace Infragistics.Win
    Public Enum DefaultableBoolean
        [Default]
        [True]
        [False]
    End Enum

    Public Enum TextPlacement
        [Default]
        LeftOfImage
        RightOfImage
        BelowImage
    End Enum

    Public Class Appearance
        Public Property BackColor As Color
        Public Property BackColor2 As Color
    End Class
End Namespace

Namespace Infragistics.Win.UltraWinToolbars
    Public Enum DockedPosition
        Top
        Bottom
        Left
        Right
        Floating
    End Enum

    Public Enum ToolbarStyle
        [Default]
        Office2000
        OfficeXP
        Office2003
        VisualStudio2005
        Office2007
    End Enum

    Public Enum ToolDisplayStyle
        [Default]
        ImageOnlyOnToolbars
        TextOnlyAlways
        ImageAndText
        TextOnlyInMenus
    End Enum

    Public Class ToolClickEventArgs
        Inherits EventArgs
        Public ReadOnly Property Tool As ToolBase
        Public Sub New(ByVal tool As ToolBase)
            Me.Tool = tool
        End Sub
    End Class

    Public Class AppearancesSmall
        Public Property Appearance As Infragistics.Win.Appearance
    End Class

    Public Class SharedProps
        Public Property Caption As String = ""
        Public Property Category As String = ""
        Public Property Shortcut As Shortcut
        Public Property ToolTipText As String = ""
        Public ReadOnly Property AppearancesSmall As New AppearancesSmall
    End Class

    Public Class InstanceProps
        Public Property IsFirstInGroup As Boolean
    End Class

    Public MustInherit Class ToolBase
        Public ReadOnly Property Key As String
        Public ReadOnly Property SharedPropsInternal As New SharedProps
        Public ReadOnly Property InstanceProps As New InstanceProps
        Public Sub New(ByVal key As String)
            Me.Key = key
        End Sub
    End Class

    Public Class ButtonTool
        Inherits ToolBase
        Public Sub New(ByVal key As String)
            MyBase.New(key)
        End Sub
    End Class

    Public Class ControlContainerTool
        Inherits ToolBase
        Public Property ControlName As String
        Public Property Control As Control
        Public Sub New(ByVal key As String)
            MyBase.New(key)
        End Sub
    End Class

    Public Class ToolsCollection
        Inherits List(Of ToolBase)
        Default Public Overloads ReadOnly Property Item(ByVal key As String) As ToolBase
            Get
                Return Find(Function(t) t.Key = key)
            End Get
        End Property
    End Class

    Public Class ToolbarSettings
        Public Property AllowCustomize As DefaultableBoolean
        Public Property AllowDockBottom As DefaultableBoolean
        Public Property AllowDockLeft As DefaultableBoolean
        Public Property AllowDockRight As DefaultableBoolean
        Public Property AllowDockTop As DefaultableBoolean
        Public Property AllowFloating As DefaultableBoolean
        Public Property AllowHiding As DefaultableBoolean
        Public Property CaptionPlacement As TextPlacement
        Public Property FillEntireRow As DefaultableBoolean
        Public Property ToolDisplayStyle As ToolDisplayStyle
    End Class

    Public Class UltraToolbar
        Public ReadOnly Property Key As String
        Public Property Text As String
        Public Property DockedColumn As Integer
        Public Property DockedRow As Integer
        Public Property DockedPosition As DockedPosition = DockedPosition.Top
        Public Property FloatingSize As Size
        Public ReadOnly Property NonInheritedTools As New ToolsCollection
        Public ReadOnly Property Settings As New ToolbarSettings
        Public Sub New(ByVal key As String)
            Me.Key = key
        End Sub
    End Class

    Public Class UltraToolbarsDockArea
        Inherits Control
        Private mPosition As DockedPosition
        Private mManager As UltraToolbarsManager

        Public Property DockedPosition As DockedPosition
            Get
                Return mPosition
            End Get
            Set(ByVal value As DockedPosition)
                mPosition = value
                Select Case value
                    Case DockedPosition.Top : Dock = DockStyle.Top
                    Case DockedPosition.Bottom : Dock = DockStyle.Bottom
                    Case DockedPosition.Left : Dock = DockStyle.Left
                    Case DockedPosition.Right : Dock = DockStyle.Right
                End Select
            End Set
        End Property

        Public Property ToolbarsManager As UltraToolbarsManager
            Get
                Return mManager
            End Get
            Set(ByVal value As UltraToolbarsManager)
                mManager = value
                value.DockAreas.Add(Me)
            End Set
        End Property
    End Class

    Public Class UltraToolbarsManager
        Inherits System.ComponentModel.Component
        Implements System.ComponentModel.ISupportInitialize

        Public Event ToolClick(ByVal sender As Object, ByVal e As ToolClickEventArgs)

        Friend ReadOnly DockAreas As New List(Of UltraToolbarsDockArea)
        Public ReadOnly Property Toolbars As New List(Of UltraToolbar)
        Public ReadOnly Property Tools As New ToolsCollection
        ''' <summary>
        ''' BeginInit does nothing here, and Style, ToolbarSettings, LockToolbars, ImageSizeSmall
        ''' and the appearances are only stored in this stub, whereas Infragistics applies them to
        ''' how the toolbars look and behave.
        ''' </summary>
        Public ReadOnly Property ToolbarSettings As New ToolbarSettings
        Public Property DesignerFlags As Integer
        Public Property DockWithinContainer As Control
        Public Property DockWithinContainerBaseType As Type
        Public Property ImageSizeSmall As Size
        Public Property LockToolbars As Boolean
        Public Property MdiMergeable As Boolean
        Public Property RightAlignedMenus As DefaultableBoolean
        Public Property ShowFullMenusDelay As Integer
        Public Property Style As ToolbarStyle

        Public Sub New(ByVal container As System.ComponentModel.IContainer)
            container.Add(Me)
        End Sub

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        ' Builds the toolbars into their dock areas once the designer has set everything.
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
            Dim tips As New ToolTip(Container) With {.ShowAlways = True}
            For Each bar As UltraToolbar In Toolbars
                Dim area As UltraToolbarsDockArea = DockAreas.Find(Function(a) a.DockedPosition = bar.DockedPosition)
                ' In this stub a toolbar whose DockedPosition no dock area has, such as Floating,
                ' is not shown at all, while Infragistics shows a floating toolbar in a window of
                ' its own.
                If area Is Nothing Then Continue For
                Dim row As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False, .Padding = New Padding(4)}
                For Each tool As ToolBase In bar.NonInheritedTools
                    Dim props As SharedProps = If(Tools(tool.Key), tool).SharedPropsInternal
                    Dim ctl As Control
                    If TypeOf tool Is ControlContainerTool Then
                        Dim cct As ControlContainerTool = tool
                        If cct.Control Is Nothing AndAlso DockWithinContainer IsNot Nothing Then
                            Dim found() As Control = DockWithinContainer.Controls.Find(cct.ControlName, True)
                            If found.Length > 0 Then cct.Control = found(0)
                        End If
                        ctl = cct.Control
                        If ctl Is Nothing Then Continue For
                        ctl.Location = Point.Empty
                        ctl.AutoSize = True ' sized to its content; Mono paints no text in a wider right-aligned LinkLabel
                    Else
                        Dim btn As New Button With {.Text = props.Caption, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
                        Dim clicked As ToolBase = tool
                        AddHandler btn.Click, Sub() RaiseEvent ToolClick(Me, New ToolClickEventArgs(clicked))
                        ctl = btn
                    End If
                    If tool.InstanceProps.IsFirstInGroup Then ctl.Margin = New Padding(8, 3, 3, 3)
                    If props.ToolTipText <> "" Then tips.SetToolTip(ctl, props.ToolTipText)
                    row.Controls.Add(ctl)
                Next
                area.Controls.Add(row)
            Next
        End Sub
    End Class
End Namespace
