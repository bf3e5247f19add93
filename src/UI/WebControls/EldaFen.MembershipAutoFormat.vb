' Defines named color schemes for the MembershipManager control and a designer auto-format that
' paints a scheme onto it. The designer creates one MembershipManagerAutoFormat per scheme name.
' Apply styles the real control, while GetPreviewControl styles the copy the base class makes for
' the preview. Both pass the inherited Name to the string overload of setStyle, which maps it to
' ten colors. The color overload then writes those colors, plus fixed fonts, borders and error
' colors, into the control's style properties, and names that match no scheme get a default
' palette.
Imports System.Web.UI

Namespace UI.WebControls
    ''' <summary>
    ''' The constant values serve both as display names and as the keys setStyle matches on. An auto
    ''' format only reaches its scheme when it was constructed with exactly one of these strings, so
    ''' editing a value changes which branch it reaches.
    ''' </summary>
    Friend Class AutoFormatStyle
        Public Const removeFormatting As String = "Remove Formatting"
        Public Const elegant As String = "Elegant"
        Public Const classic As String = "Classic"
        Public Const simple As String = "Simple"
        Public Const professional As String = "Professional"
        Public Const autumn As String = "Autum"
        Public Const oceanica As String = "Oceanica"
        Public Const brownSugar As String = "Brown Sugar"
        Public Const slate As String = "Slate"
        Public Const sandAndSky As String = "Sand and Sky"
        Public Const rainyDay As String = "Rainy Day"
        Public Const mistyLilac As String = "Misty Lilac"
        Public Const blackAndBlue As String = "Black and Blue"
        Public Const midnight As String = "Midnight"
        Public Const sunflower As String = "Sun Flower"
    End Class

    Friend Class MembershipManagerAutoFormat
        Inherits System.Web.UI.Design.DesignerAutoFormat

        ''' <summary>
        ''' The name becomes the inherited Name, which is later the only input Apply and
        ''' GetPreviewControl use to choose a palette.
        ''' </summary>
        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        ''' <summary>
        ''' Controls that are not a MembershipManager are left untouched, with no error raised.
        ''' </summary>
        Public Overrides Sub Apply(ByVal control As System.Web.UI.Control)
            If TypeOf control Is MembershipManager Then
                setStyle(CType(control, MembershipManager), Me.Name)
            End If
        End Sub

        ''' <summary>
        ''' setStyle changes the preview copy that the base implementation makes, so the control on
        ''' the design surface keeps its styles until the scheme is applied.
        ''' </summary>
        Public Overrides Function GetPreviewControl(ByVal runtimeControl As System.Web.UI.Control) As System.Web.UI.Control
            Dim previewControl As System.Web.UI.Control = MyBase.GetPreviewControl(runtimeControl)
            ' If the base copy is not a MembershipManager, it is returned as it is, unstyled.
            If TypeOf previewControl Is MembershipManager Then
                Dim control As MembershipManager = CType(previewControl, MembershipManager)
                setStyle(control, Me.Name)
            End If
            Return previewControl
        End Function

        ''' <summary>
        ''' Maps a scheme name to a palette by matching format against the AutoFormatStyle
        ''' constants. It then hands ten colors, in the parameter order of the color overload, to
        ''' that overload.
        ''' </summary>
        Public Shared Sub setStyle(ByVal control As MembershipManager, ByVal format As String)
            With control
                Select Case format
                    ' Remove Formatting is the one branch that skips the color overload and defers
                    ' to the control's own RemoveFormatting.
                    Case AutoFormatStyle.removeFormatting
                        control.RemoveFormatting()
                    Case AutoFormatStyle.elegant
                        ' Arguments run backColor, titleBarBackColor, titleBarForeColor,
                        ' toolbarBackColor, userNameForeColor, userListForeColor,
                        ' viewHeadingForeColor, viewBackColor, viewTitleBackColor,
                        ' viewTitleForeColor. For Elegant that gives a Beige body, a Navy title
                        ' bar and border with White text, a LightSteelBlue toolbar and Black user
                        ' text. The view panel is White, with a Brown heading and a Brown title
                        ' bar carrying White text.
                        setStyle(control, Drawing.Color.Beige, Drawing.Color.Navy, Drawing.Color.White, Drawing.Color.LightSteelBlue, Drawing.Color.Black, Drawing.Color.Black, Drawing.Color.Brown, Drawing.Color.White, Drawing.Color.Brown, Drawing.Color.White)
                    Case AutoFormatStyle.classic
                        setStyle(control, Drawing.Color.White, Drawing.Color.Navy, Drawing.Color.White, Drawing.Color.LightBlue, Drawing.Color.Navy, Drawing.Color.Black, Drawing.Color.Black, Drawing.Color.LightBlue, Drawing.Color.RoyalBlue, Drawing.Color.White)
                    Case AutoFormatStyle.professional
                        setStyle(control, Drawing.Color.White, Drawing.Color.Navy, Drawing.Color.White, Drawing.Color.Silver, Drawing.Color.Navy, Drawing.Color.Black, Drawing.Color.Black, Drawing.Color.LightBlue, Drawing.Color.Navy, Drawing.Color.White)
                    Case AutoFormatStyle.autumn
                        setStyle(control, Drawing.Color.DarkKhaki, Drawing.Color.Brown, Drawing.Color.White, Drawing.Color.Peru, Drawing.Color.DarkGreen, Drawing.Color.Black, Drawing.Color.SaddleBrown, Drawing.Color.Wheat, Drawing.Color.Olive, Drawing.Color.White)
                    Case AutoFormatStyle.oceanica
                        setStyle(control, Drawing.Color.MediumAquamarine, Drawing.Color.MidnightBlue, Drawing.Color.White, Drawing.Color.MediumTurquoise, Drawing.Color.MidnightBlue, Drawing.Color.Black, Drawing.Color.Teal, Drawing.Color.Aquamarine, Drawing.Color.Teal, Drawing.Color.White)
                    Case AutoFormatStyle.brownSugar
                        setStyle(control, Drawing.Color.Khaki, Drawing.Color.DarkGoldenrod, Drawing.Color.White, Drawing.Color.Wheat, Drawing.Color.Brown, Drawing.Color.Black, Drawing.Color.DarkRed, Drawing.Color.Wheat, Drawing.Color.Khaki, Drawing.Color.Brown)
                    Case AutoFormatStyle.slate
                        setStyle(control, Drawing.Color.LightSlateGray, Drawing.Color.DarkSlateGray, Drawing.Color.LightSteelBlue, Drawing.Color.LightSteelBlue, Drawing.Color.LightBlue, Drawing.Color.Black, Drawing.Color.DarkSlateGray, Drawing.Color.LightSteelBlue, Drawing.Color.SlateGray, Drawing.Color.DarkSlateGray)
                    Case AutoFormatStyle.sandAndSky
                        setStyle(control, Drawing.Color.DeepSkyBlue, Drawing.Color.RoyalBlue, Drawing.Color.LightSteelBlue, Drawing.Color.PaleGoldenrod, Drawing.Color.MidnightBlue, Drawing.Color.Black, Drawing.Color.Navy, Drawing.Color.PaleGoldenrod, Drawing.Color.MediumBlue, Drawing.Color.Cyan)
                    Case AutoFormatStyle.rainyDay
                        setStyle(control, Drawing.Color.Gainsboro, Drawing.Color.ForestGreen, Drawing.Color.WhiteSmoke, Drawing.Color.Silver, Drawing.Color.MidnightBlue, Drawing.Color.Black, Drawing.Color.DimGray, Drawing.Color.WhiteSmoke, Drawing.Color.Gray, Drawing.Color.Gainsboro)
                    Case AutoFormatStyle.mistyLilac
                        setStyle(control, Drawing.Color.Lavender, Drawing.Color.BlueViolet, Drawing.Color.WhiteSmoke, Drawing.Color.Gainsboro, Drawing.Color.MidnightBlue, Drawing.Color.Black, Drawing.Color.Indigo, Drawing.Color.LavenderBlush, Drawing.Color.MediumPurple, Drawing.Color.Pink)
                    Case AutoFormatStyle.blackAndBlue
                        setStyle(control, Drawing.Color.RoyalBlue, Drawing.Color.Black, Drawing.Color.White, Drawing.Color.DodgerBlue, Drawing.Color.Black, Drawing.Color.Black, Drawing.Color.Black, Drawing.Color.White, Drawing.Color.Black, Drawing.Color.White)
                    Case AutoFormatStyle.midnight
                        ' Midnight is the only scheme whose user list text is not Black; both its
                        ' user name and user list text are Gray against a Black body.
                        setStyle(control, Drawing.Color.Black, Drawing.Color.Black, Drawing.Color.White, Drawing.Color.SlateGray, Drawing.Color.Gray, Drawing.Color.Gray, Drawing.Color.Black, Drawing.Color.DarkGray, Drawing.Color.Black, Drawing.Color.Silver)
                    Case AutoFormatStyle.sunflower
                        setStyle(control, Drawing.Color.Gold, Drawing.Color.DarkOrange, Drawing.Color.White, Drawing.Color.Goldenrod, Drawing.Color.DarkGoldenrod, Drawing.Color.Black, Drawing.Color.DarkGoldenrod, Drawing.Color.White, Drawing.Color.Goldenrod, Drawing.Color.Black)
                    ' Any name that matches no constant ends here, including Simple, which has no
                    ' Case of its own. Such names get a White and Navy palette with a RoyalBlue
                    ' view title.
                    Case Else
                        setStyle(control, Drawing.Color.White, Drawing.Color.Navy, Drawing.Color.White, Drawing.Color.Silver, Drawing.Color.Navy, Drawing.Color.Black, Drawing.Color.Navy, Drawing.Color.White, Drawing.Color.RoyalBlue, Drawing.Color.White)
                End Select
            End With
        End Sub

        ''' <summary>
        ''' Writes one palette onto the control's styles. Each call sets the same properties
        ''' whatever the colors, so applying a second scheme replaces everything the first one set
        ''' here rather than mixing with it. Several parameters feed more than one property:
        ''' titleBarBackColor also colors the outer border, viewBackColor fills both the view panel
        ''' and its heading, and viewTitleBackColor also colors the view panel border.
        ''' </summary>
        Friend Shared Sub setStyle(ByVal control As MembershipManager, ByVal backColor As Drawing.Color, ByVal titleBarBackColor As Drawing.Color, ByVal titleBarForeColor As Drawing.Color, ByVal toolbarBackColor As Drawing.Color, ByVal userNameForeColor As Drawing.Color, ByVal userListForeColor As Drawing.Color, ByVal viewHeadingForeColor As Drawing.Color, ByVal viewBackColor As Drawing.Color, ByVal viewTitleBackColor As Drawing.Color, ByVal viewTitleForeColor As Drawing.Color)
            With control
                ' Font name and size are fixed for every scheme; only the colors vary.
                .Font.Name = "Verdana"
                .Font.Size = System.Web.UI.WebControls.FontUnit.Small
                .BackColor = backColor
                .BorderColor = titleBarBackColor
                .BorderStyle = System.Web.UI.WebControls.BorderStyle.Solid
                .BorderWidth = New System.Web.UI.WebControls.Unit(1)

                ' The current user and user list panels get transparent, borderless styles, so the
                ' control's BackColor shows through them.
                .CurrentUserPanelStyle.BackColor = Drawing.Color.Transparent
                .CurrentUserPanelStyle.ForeColor = userNameForeColor
                .CurrentUserPanelStyle.BorderColor = Drawing.Color.Transparent
                .CurrentUserPanelStyle.BorderStyle = System.Web.UI.WebControls.BorderStyle.NotSet
                ' A Unit built with no arguments is an empty unit, which leaves the border width
                ' unspecified.
                .CurrentUserPanelStyle.BorderWidth = New System.Web.UI.WebControls.Unit
                .CurrentUserPanelStyle.Font.Bold = True

                ' The error panel is red with white text under every scheme, whatever the palette.
                .ErrorPanelStyle.BackColor = Drawing.Color.Red
                .ErrorPanelStyle.ForeColor = Drawing.Color.White

                .RowHighlightColor = Drawing.Color.White

                .TitleBarStyle.BackColor = titleBarBackColor
                .TitleBarStyle.ForeColor = titleBarForeColor
                .TitleBarStyle.Font.Bold = True

                .ToolBarStyle.BackColor = toolbarBackColor
                .ToolBarStyle.ForeColor = Drawing.Color.Black

                .UserListPanelStyle.BackColor = Drawing.Color.Transparent
                .UserListPanelStyle.ForeColor = userListForeColor
                .UserListPanelStyle.BorderColor = Drawing.Color.Transparent
                .UserListPanelStyle.BorderStyle = System.Web.UI.WebControls.BorderStyle.NotSet
                .UserListPanelStyle.BorderWidth = New System.Web.UI.WebControls.Unit

                ' The heading shares the view panel background, so only viewHeadingForeColor and
                ' bold text set it apart from the panel body.
                .ViewPanelHeadingStyle.BackColor = viewBackColor
                .ViewPanelHeadingStyle.ForeColor = viewHeadingForeColor
                .ViewPanelHeadingStyle.Font.Bold = True

                .ViewPanelStyle.BackColor = viewBackColor
                .ViewPanelStyle.ForeColor = Drawing.Color.Black
                .ViewPanelStyle.BorderColor = viewTitleBackColor
                .ViewPanelStyle.BorderStyle = System.Web.UI.WebControls.BorderStyle.Solid
                .ViewPanelStyle.BorderWidth = New System.Web.UI.WebControls.Unit

                .ViewPanelTitleStyle.BackColor = viewTitleBackColor
                .ViewPanelTitleStyle.ForeColor = viewTitleForeColor
                ' The view title is explicitly not bold, unlike the title bar, the heading and the
                ' current user panel.
                .ViewPanelTitleStyle.Font.Bold = False
            End With
        End Sub

    End Class

End Namespace
