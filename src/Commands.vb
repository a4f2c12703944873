' Procedures that menu buttons run by name through CallByName: the about form, commenting and
' numbering of lines, reopening the last menu used, exporting code to HTML, and the type and class
' builders. The editing commands do nothing without a current module. Each button click creates a
' fresh Commands instance, so no state carries over between commands.
Imports System.ComponentModel

Friend Class Commands

    ''' <summary>
    ''' Win32 call that moves the mouse pointer to the given screen coordinates, used by
    ''' LastPosition.
    ''' </summary>
    Private Declare Function SetCursorPos Lib "user32.dll" _
                              (ByVal X As Integer, ByVal Y As Integer) As Boolean

    Public Sub License()
        Dim about As New FormAbout()
        about.ShowDialog()
        about = Nothing
    End Sub
    Public Sub OpenAboutForm()
        Dim about As New FormAbout()
        about.ShowDialog()
        about = Nothing
    End Sub

    Public Sub CommentLinesAdd()
        If Not CodeContext.HasCurrentModule Then
            Exit Sub
        End If
        Code.CommentBlock()
    End Sub
    Public Sub CommentLinesRemove()
        If Not CodeContext.HasCurrentModule Then
            Exit Sub
        End If
        Code.UnCommentBlock()
    End Sub

    Public Sub NumberLinesAdd()
        If Not CodeContext.HasCurrentModule Then
            Exit Sub
        End If
        NumberLines.NumberLinesAdd(0)
    End Sub

    Public Sub NumberLinesRemove()
        If Not CodeContext.HasCurrentModule Then
            Exit Sub
        End If
        NumberLines.NumberLinesRemove()
    End Sub

    ''' <summary>
    ''' Reopens the menu path to the last popup used and moves the mouse pointer onto it. The code
    ''' walks up the popups to the top one under a CommandBarButtonMenu, recording captions from the
    ''' top down. It then opens the menus downward by matching those captions. If a caption is no
    ''' longer found, the walk stops at the deepest item reached.
    ''' </summary>
    Public Sub LastPosition()
        Dim container = AppToolbar.LastPopup
        If container Is Nothing Then Exit Sub

        'first get the hierarchy of the parent menutoolstrips
        Dim parents As New List(Of System.Windows.Forms.ToolStripMenuItem)
        Dim hierarchy As New List(Of String)


        Dim firstDropDown As System.Windows.Forms.ToolStripMenuItem = Nothing
        Dim parentCommandbarButtonMenu As CommandBarButtonMenu = Nothing

        'walk up the popups until the parent is no longer a CommandBarPopup,
        'collecting the captions on the way
        Do While TypeOf container.Parent Is CommandBarPopup
            ' Inserting at index 0 keeps top-down order: for the path Edit > Format > Case, the
            ' list reads Format, Case, and Edit becomes firstDropDown.
            hierarchy.Insert(0, container.Caption)
            container = container.Parent
        Loop

        firstDropDown = container.MenuItem
        'this is the toolstrip of type CommandBarButtonMenu that has firstDropDown
        'as drop down
        parentCommandbarButtonMenu = container.Parent

        Dim selectedMenuTitle As System.Windows.Forms.ToolStripMenuItem = Nothing
        If firstDropDown Is Nothing Then
            Exit Sub
        End If
        If Not firstDropDown.Enabled Then
            Exit Sub
        End If

        'show the context menu strip
        'and show the drop down list so that the icons are visible
        parentCommandbarButtonMenu.ShowContextMenuStrip()
        firstDropDown.Select()
        firstDropDown.ShowDropDown()
        selectedMenuTitle = firstDropDown


        'starting with firstDropDown, follow the hierarchy
        'by drilling down succesively selecting parents
        'until the container is reached
        For Each title In hierarchy

            Try
                For Each child In selectedMenuTitle.DropDownItems.OfType(Of System.Windows.Forms.ToolStripMenuItem)()
                    If child.Text = title Then
                        child.Select()
                        child.ShowDropDown()
                        selectedMenuTitle = child
                        Exit For
                    End If
                Next
            Catch ex As Exception

            End Try
        Next

        Try
            Dim x As Integer
            Dim y As Integer
            ' Item bounds are relative to the owning dropdown, so the dropdown's position is added
            ' and the pointer goes to the item's centre. For example, Left 10 in a dropdown at 200
            ' with width 100 gives x = 260.
            x = selectedMenuTitle.Bounds.Left + selectedMenuTitle.GetCurrentParent.Bounds.Left
            y = selectedMenuTitle.Bounds.Top + selectedMenuTitle.GetCurrentParent.Bounds.Top
            Dim w = selectedMenuTitle.Bounds.Width
            Dim h = selectedMenuTitle.Bounds.Height
            Me.SetCursorPos(x + (w / 2), y + (h / 2))
        Catch ex As Exception

        End Try

    End Sub

    Public Sub PrintAsHTML()
        If Not CodeContext.HasCurrentModule Then
            Exit Sub
        End If
        ' A fixed file in the temp folder, overwritten on each export and then opened with the
        ' program Windows associates with .html.
        Dim HTMLfile As String = System.IO.Path.Combine(System.IO.Path.GetTempPath, "welsatec.html")
        Dim HTML = "<html><head><title>{0}</title></head><body><pre><code>{1}</code></pre></body></html>"
        Dim body As String = CurrentModule.SelectedString
        If body.Length = 0 Then
            Dim procedure = CodeContext.CurrentLine.Procedure
            If procedure Is Nothing Then
                body = CurrentModule.Lines(1, CurrentModule.CountOfLines)
            Else
                body = CurrentModule.Lines(procedure.ProcBodyStartLine, procedure.ProcBodyEndLine - procedure.ProcBodyStartLine + 1)
            End If
        End If
        body = VB2HTML.ColorizeVB2(body)
        Dim headTitle As String = ""
        ' The title is the module's component name; if that lookup fails, the title stays empty.
        Try
            headTitle = CodeContext.CodeContext.CurrentCodeModule.Parent.Name
        Catch ex As Exception
        End Try


        HTML = HTML.Replace("{0}", headTitle).Replace("{1}", body)
        System.IO.File.WriteAllText(HTMLfile, HTML)
        System.Diagnostics.Process.Start(HTMLfile)
    End Sub

    Public Sub TypeBuilder()
        Dim builder As New TypeBuilder
        builder.Execute()
    End Sub

    Public Sub ClassBuilder()
        Dim builder As New ClassBuilder()
        builder.Execute()
    End Sub

End Class
