' Shows a tray icon with a three-entry context menu and a balloon tip, and answers a double-click
' or a menu click with a message box built from file version data, licensee values and
' string-table text. The constructor only stores values through UpdateTrayInfo, because the
' NotifyIcon does not exist yet. CreateTrayIcon must then be called to build the container,
' NotifyIcon, menu and icon. Later UpdateTrayInfo calls replace the stored values and rebuild the
' menu, icon, tooltip and balloon on the existing NotifyIcon. Dispose releases the container,
' which owns the NotifyIcon and the menus created in it, plus the current icon.
Imports System.ComponentModel

Namespace TrayNotifierApp
    Friend Class TrayNotifier
        Implements IDisposable

        ''' <summary>
        ''' Holds the NotifyIcon and each ContextMenuStrip created with it, so disposing it in
        ''' Dispose releases them too. It stays Nothing until CreateTrayIcon runs its building
        ''' branch.
        ''' </summary>
        Private components As IContainer

#Region " Tray Components "

        Private WithEvents ntiSysTray As NotifyIcon
        Private ctxMenu As ContextMenuStrip
        ''' <summary>
        ''' These fields are declared WithEvents, so the Handles clauses below follow whichever
        ''' instance is assigned. The items UpdateTrayInfo creates get the click handlers without
        ''' any AddHandler call.
        ''' </summary>
        Private WithEvents ctxiAbout As ToolStripMenuItem
        Private WithEvents ctxiSeparator As ToolStripSeparator
        Private WithEvents ctxiWhatsThis As ToolStripMenuItem

        ''' <summary>
        ''' Loaded from an embedded resource stream and not added to components, so it is disposed
        ''' by hand when replaced and in Dispose.
        ''' </summary>
        Private trayIcon As Icon

#Region " Licensee "

        Private isFullMode As Boolean
        Private companyName As String
        Private licenseTypeName As String
#End Region

        Private versionInfo As FileVersionInfo

        ''' <summary>
        ''' OnWhatsThisClicked compares this value against the four values below to choose its text.
        ''' The fields are stored from parameters in a different order than they are declared here.
        ''' </summary>
        Private currentMode As String
        Private firstMode As String
        Private thirdMode As String
        Private fourthMode As String
        Private secondMode As String

#End Region

        ''' <summary>
        ''' Lets Dispose run its release steps only once.
        ''' </summary>
        Private disposedValue As Boolean

        Friend Sub New(ByVal fullMode As Boolean, _
                       ByVal company As String, ByVal licenseType As String, ByVal fileVersion As System.Diagnostics.FileVersionInfo, _
                       ByVal mode As String, ByVal modeFirst As String, ByVal modeSecond As String, _
                       ByVal modeThird As String, ByVal modeFourth As String)
            ' While ntiSysTray is still Nothing, UpdateTrayInfo stores the values and returns
            ' early. If GetFlag(140) is false it stores nothing at all.
            UpdateTrayInfo(fullMode, company, licenseType, fileVersion, mode, modeFirst, modeSecond, modeThird, modeFourth)
        End Sub

        ''' <summary>
        ''' versionInfo must already be set by UpdateTrayInfo, because ProductName is read here for
        ''' the tooltip and balloon. It always returns True.
        ''' </summary>
        Friend Function CreateTrayIcon() As Boolean
            ' The container, NotifyIcon, icon and menu items are built only when GetFlag(136) is
            ' false. The steps after End If run in either case.
            If Resources2.StringTable.GetFlag(136) Then

            Else
                ' Created first so the NotifyIcon and menu can be registered with it and disposed
                ' through it.
                components = New System.ComponentModel.Container

                ntiSysTray = New NotifyIcon(components)
                ctxMenu = New ContextMenuStrip(components)
                trayIcon = New Icon(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(Resources2.StringTable.GetString(49502)))
                ctxiAbout = New ToolStripMenuItem(Resources2.StringTable.GetString(49544))
                ctxiSeparator = New ToolStripSeparator()
                ctxiWhatsThis = New ToolStripMenuItem(Resources2.StringTable.GetString(49558))

                ' Paired with ResumeLayout(False) further down, so adding the items does not
                ' trigger a layout pass for each one.
                ctxMenu.SuspendLayout()

                '
                'ctxMenu
                '
                ctxMenu.Name = Resources2.StringTable.GetString(49586)
                ctxMenu.Size = New System.Drawing.Size(147, 98)

                '
                'ctxiAbout
                '
                ctxiAbout.Name = Resources2.StringTable.GetString(49610)
                ctxiAbout.Size = New System.Drawing.Size(146, 22)

                '
                'ctxiSeparator
                '
                ctxiSeparator.Name = Resources2.StringTable.GetString(49630)
                ctxiSeparator.Size = New System.Drawing.Size(143, 6)

            End If

            '
            'ctxiWhatsThis
            '
            ctxiWhatsThis.Name = Resources2.StringTable.GetString(49658)
            ctxiWhatsThis.Size = New System.Drawing.Size(146, 22)

            ' The array order sets the menu order: About, then the separator, then What's This.
            ctxMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {ctxiAbout, _
                                                                             ctxiSeparator, _
                                                                             ctxiWhatsThis})

            ntiSysTray.Icon = trayIcon
            ' Only the suffix after ProductName depends on full mode.
            If isFullMode = True Then
                ntiSysTray.Text = versionInfo.ProductName & Resources2.StringTable.GetString(49686)
            Else
                ntiSysTray.Text = versionInfo.ProductName & Resources2.StringTable.GetString(49726)
            End If
            ntiSysTray.ContextMenuStrip = ctxMenu

            ctxMenu.ResumeLayout(False)

            ' The icon is made visible before ShowBalloonTip, because the balloon is attached to
            ' the tray icon.
            ntiSysTray.Visible = True
            If isFullMode = True Then
                ' In full mode the balloon lasts 2000 ms and puts companyName and licenseTypeName
                ' between string-table pieces. Otherwise it lasts 5000 ms and shows fixed text.
                ntiSysTray.ShowBalloonTip(2000, versionInfo.ProductName, Resources2.StringTable.GetString(49760) & companyName & Resources2.StringTable.GetString(49794) & licenseTypeName & Resources2.StringTable.GetString(49830), ToolTipIcon.Info)
            Else
                ntiSysTray.ShowBalloonTip(5000, versionInfo.ProductName, Resources2.StringTable.GetString(49912), ToolTipIcon.Info)
            End If

            Return True

        End Function

        Friend Sub UpdateTrayInfo(ByVal fullMode As Boolean, _
                                  ByVal company As String, ByVal licenseType As String, ByVal fileVersion As System.Diagnostics.FileVersionInfo, _
                                  ByVal mode As String, ByVal modeFirst As String, ByVal modeSecond As String, _
                                  ByVal modeThird As String, ByVal modeFourth As String)
            ' All of the work is gated on this flag; when it is false, neither the fields nor the
            ' tray change.
            If Resources2.StringTable.GetFlag(140) Then
                isFullMode = fullMode
                companyName = company
                licenseTypeName = licenseType
                versionInfo = fileVersion

                currentMode = mode
                firstMode = modeFirst
                thirdMode = modeThird
                fourthMode = modeFourth
                secondMode = modeSecond


                ' Reached from the constructor, before CreateTrayIcon has built the NotifyIcon;
                ' only the stored fields change.
                If ntiSysTray Is Nothing Then
                    Exit Sub
                End If

                ' The new menu joins the same container, so Dispose releases it along with the
                ' earlier one. Assigning the WithEvents items below moves the click handlers onto
                ' the new items.
                ctxMenu = New ContextMenuStrip(components)
                ' Keeps the old icon so it can be disposed only after the NotifyIcon has switched
                ' to the new one. Disposing it earlier would leave the tray showing a disposed
                ' icon.
                Dim oldIcon As Icon = trayIcon
                trayIcon = New Icon(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(Resources2.StringTable.GetString(50020)))
                ctxiAbout = New ToolStripMenuItem(Resources2.StringTable.GetString(50062))
                ctxiSeparator = New ToolStripSeparator()
                ctxiWhatsThis = New ToolStripMenuItem(Resources2.StringTable.GetString(50076))

                ctxMenu.SuspendLayout()

                '
                'ctxMenu
                '
                ctxMenu.Name = Resources2.StringTable.GetString(50104)
                ctxMenu.Size = New System.Drawing.Size(147, 98)

                '
                'ctxiAbout
                '
                ctxiAbout.Name = Resources2.StringTable.GetString(50128)
                ctxiAbout.Size = New System.Drawing.Size(146, 22)

                '
                'ctxiSeparator
                '
                ctxiSeparator.Name = Resources2.StringTable.GetString(50148)
                ctxiSeparator.Size = New System.Drawing.Size(143, 6)

                '
                'ctxiWhatsThis
                '
                ctxiWhatsThis.Name = Resources2.StringTable.GetString(50176)
                ctxiWhatsThis.Size = New System.Drawing.Size(146, 22)

                ctxMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {ctxiAbout, _
                                                                                 ctxiSeparator, _
                                                                                 ctxiWhatsThis})

                ntiSysTray.Icon = trayIcon
                ' The replaced icon is no longer shown, so its handle is released.
                If oldIcon IsNot Nothing Then oldIcon.Dispose()
                If isFullMode = True Then
                    ntiSysTray.Text = versionInfo.ProductName & Resources2.StringTable.GetString(50204)
                Else
                    ntiSysTray.Text = versionInfo.ProductName & Resources2.StringTable.GetString(50244)
                End If
                ntiSysTray.ContextMenuStrip = ctxMenu

                ctxMenu.ResumeLayout(False)

                ' As in CreateTrayIcon, each update shows the balloon again with the new licensee
                ' values.
                ntiSysTray.Visible = True
                If isFullMode = True Then
                    ntiSysTray.ShowBalloonTip(2000, versionInfo.ProductName, Resources2.StringTable.GetString(50278) & companyName & Resources2.StringTable.GetString(50312) & licenseTypeName & Resources2.StringTable.GetString(50348), ToolTipIcon.Info)
                Else
                    ntiSysTray.ShowBalloonTip(5000, versionInfo.ProductName, Resources2.StringTable.GetString(50430), ToolTipIcon.Info)
                End If

            End If

        End Sub

        ''' <summary>
        ''' A double-click on the icon and the About item both lead to the same dialog.
        ''' </summary>
        Private Sub OnTrayDoubleClick(ByVal sender As System.Object, ByVal e As EventArgs) Handles ntiSysTray.DoubleClick
            ShowAbout()
        End Sub

        Friend Sub OnAboutClicked(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ctxiAbout.Click
            ShowAbout()
        End Sub

        Friend Sub OnWhatsThisClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles ctxiWhatsThis.Click
            If Resources2.StringTable.GetFlag(144) Then
                Dim message As String = ""
                ' The first match wins, checked in the order first, second, third, fourth. For
                ' example, if currentMode and secondMode are both "B" and firstMode is "A", the
                ' second text is shown. If nothing matches, message stays empty and an empty box
                ' appears.
                If currentMode = firstMode Then
                    message = Resources2.StringTable.GetString(50538) & versionInfo.ProductName & Resources2.StringTable.GetString(50828)
                ElseIf currentMode = secondMode Then
                    message = Resources2.StringTable.GetString(51462) & versionInfo.ProductName & Resources2.StringTable.GetString(51720)
                ElseIf currentMode = thirdMode Then
                    message = Resources2.StringTable.GetString(52066) & versionInfo.ProductName & Resources2.StringTable.GetString(52324)
                ElseIf currentMode = fourthMode Then
                    message = Resources2.StringTable.GetString(52668) & versionInfo.ProductName & Resources2.StringTable.GetString(52926)
                End If

                ' Any exception from MsgBox is ignored, so the click handler always returns
                ' normally.
                Try
                    MsgBox(message, MsgBoxStyle.Information, Resources2.StringTable.GetString(53268))
                Catch ex As Exception
                End Try
            End If

        End Sub

        Private Sub ShowAbout()
            If Resources2.StringTable.GetFlag(148) Then
                Dim message As String = ""

                ' Each version part is turned into text. For example, major 2, minor 5, build 0
                ' become "2", "5" and "0", joined with string-table separators below.
                Dim FileMajorPart As String = versionInfo.FileMajorPart.ToString
                Dim FileMinorPart As String = versionInfo.FileMinorPart.ToString
                Dim FileBuildPart As String = versionInfo.FileBuildPart.ToString

                ' Either value can be Nothing when the file has no such entry; VB's & operator
                ' treats Nothing as an empty string.
                Dim Comments As String = versionInfo.Comments
                Dim LegalCopyright As String = versionInfo.LegalCopyright

                ' Only this branch shows the company and licence type; the other appends fixed text that
                ' passes through Unscramble.
                If isFullMode = True Then
                    message = Comments & Resources2.StringTable.GetString(53296) & FileMajorPart & Resources2.StringTable.GetString(53320) & FileMinorPart & Resources2.StringTable.GetString(53326) & FileBuildPart & Resources2.StringTable.GetString(53332) & LegalCopyright & Resources2.StringTable.GetString(53342) & companyName & Resources2.StringTable.GetString(53440) & licenseTypeName
                Else
                    message = Comments & Resources2.StringTable.GetString(53476) & FileMajorPart & Resources2.StringTable.GetString(53500) & FileMinorPart & Resources2.StringTable.GetString(53506) & FileBuildPart & Resources2.StringTable.GetString(53512) & LegalCopyright & Resources2.StringTable.GetString(53522) & Unscramble(Resources2.StringTable.GetString(53534))
                End If

                Try
                    MsgBox(message, MsgBoxStyle.Information, Resources2.StringTable.GetString(53568))
                Catch ex As Exception
                End Try

            End If
        End Sub

        ''' <summary>
        ''' Reseeds VB's generator from the negated text length and XORs each character code with
        ''' the next Rnd()*99, which CInt rounds to 0 through 99. Because the key sequence depends
        ''' only on the length, running the result through again with the same length restores the
        ''' input.
        ''' </summary>
        Private Function Unscramble(ByVal text As String) As String
            Dim seed As Integer = -text.Length
            Dim result As String = ""
            ' Calling Rnd with a negative argument resets the sequence. For a 3-character text the
            ' seed is -3, so every 3-character input uses the same three keys.
            Rnd(seed)
            For i As Integer = 1 To text.Length
                ' Mid$(text, i) returns the rest of the string from position i, and AscW takes its
                ' first character, so this reads character i.
                result = result & ChrW(AscW(Mid$(text, i)) Xor CInt(Rnd() * 99)).ToString
            Next

            Return result
        End Function
        ''' <summary>
        ''' When disposing is True, managed members are released. Disposing components removes the
        ''' NotifyIcon from the tray and disposes the menus in it.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If Not (Me.components Is Nothing) Then
                        Me.components.Dispose()
                    End If
                    If Not versionInfo Is Nothing Then
                        versionInfo = Nothing
                    End If
                    ' The icon is outside the container, so it needs its own Dispose call.
                    If Not trayIcon Is Nothing Then
                        trayIcon.Dispose()
                        trayIcon = Nothing
                    End If
                    ' Setting these WithEvents fields to Nothing also detaches their Click
                    ' handlers.
                    If Not ctxiAbout Is Nothing Then
                        ctxiAbout = Nothing
                    End If
                    If Not ctxiSeparator Is Nothing Then
                        ctxiSeparator = Nothing
                    End If
                    If Not ctxiWhatsThis Is Nothing Then
                        ctxiWhatsThis = Nothing
                    End If
                End If
            End If
            ' Set whether or not disposing is True, so any later call skips the release steps.
            Me.disposedValue = True
        End Sub

        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            ' Tells the runtime that no finalization is needed for this object.
            GC.SuppressFinalize(Me)
        End Sub

    End Class
End Namespace
