Option Strict On
Option Explicit On

Imports System.Xml.Linq
Imports System.IO

Public Class CommandBarPopupExternal : Inherits CommandBarPopup

    ''' <summary>
    ''' Parses a popup whose children come from an external XML file. Anything that stops that file
    ''' being used leaves success False, so the fallback at the end parses the inline element
    ''' together with its children.
    ''' </summary>
    Public Overrides Sub Parse(element As XElement, Optional withControls As Boolean = True)
        Dim success As Boolean = False
        Dim saved As XElement = element

        Try

            'read the values from the xml fragment
            If element.Attribute("SourceFile") IsNot Nothing Then

                Dim include As Boolean = True

                'maybe there is a secondary class restriction to use as condition for including this external popup
                'this is a additional value that can be used to decide if a popup containting a reference to an external popup should be included or not
                'for example, if some functionality in an external popup requires using an external type of reference to work, then no need to show it if the reference
                'is already in the project
                Dim element_ref As XElement = Nothing

                ' If the EnabledIfs element is absent, the chained Element call throws. Catching
                ' that leaves element_ref Nothing and the popup included.
                Try
                    element_ref = element.Element(ElementEnabledIfs).Element(ElementEnabledIf)
                Catch ex As Exception
                End Try


                'in this case there is no need to specify requirement of a reference for this to be used; only interested in control types which
                'generally require some specific reference to work
                If element_ref IsNot Nothing Then
                    Dim rlist As New Generic.List(Of String)
                    rlist.Add("Excel")
                    rlist.Add("Access")
                    rlist.Add("Word")
                    rlist.Add("Visio")
                    rlist.Add("PowerPoint")
                    rlist.Add("Publisher")
                    rlist.Add("FrontPage")
                    rlist.Add("Outlook")
                    rlist.Add("MSProject")

                    ' Only the application names in this list are checked. The popup is excluded
                    ' only when the named reference is absent from the project. Any other value
                    ' keeps include True.
                    If rlist.Contains(element_ref.Value) AndAlso Not CodeContext.ReferenceExists(element_ref.Value) Then include = False

                End If
                Me.SourceFile = element.Attribute("SourceFile").Value

                If element.Attribute("FragmentFolder") IsNot Nothing Then
                    Me.FragmentFolder = element.Attribute("FragmentFolder").Value
                End If

                If element.Attribute("Parent") IsNot Nothing Then
                    Me.ParentClass = element.Attribute("Parent").Value
                End If

                ' This runs before the include test, so ParentClass is set even for popups left
                ' without children.
                If String.IsNullOrEmpty(Me.ParentClass) OrElse Me.ParentClass = "parent" Then

                    If Me.Parent IsNot Nothing AndAlso TypeOf Me.Parent Is CommandBarPopup Then

                        'an empty string means the parent should be the associated module
                        'text "parent" means the parent class is the class of the parent control
                        'otherwise the value will be set to the type of one of the "reflected" object parents (see reflectedObject enumeration in CommandBarControl

                        Me.ParentClass = DirectCast(Me.Parent, CommandBarPopup).ParentClass
                    Else

                        'otherwise the value is set to the filename of the fragment (without extension)
                        'this allows child popup controls to be associated with this file even if the menu is external

                        Me.ParentClass = IO.Path.GetFileNameWithoutExtension(Me.SourceFile)
                    End If
                End If
                If include Then
                    'parse the popup
                    If IO.File.Exists(IO.Path.Combine(AppSettings.AppPath, SourceFile)) Then

                        ' The base parse reads only the inline definition, without children.
                        ' XmlElement is then replaced with the external document root, and child
                        ' controls are left for ParseControlsOnClick.
                        MyBase.Parse(saved, False)
                        Dim document As XDocument = XDocument.Load(IO.Path.Combine(AppSettings.AppPath, SourceFile))
                        ParseControlsOnClick = True
                        Me.XmlElement = document.Root

                        ' A missing file leaves success False, so the fallback parses the inline
                        ' definition with children.
                        success = True

                    End If

                Else
                    'an external module popup was specified that includes content that doesnt make sense to add to the current file
                    'treat the parent control like an internal popup definition that simply has no child controls defined
                    'this allows utility to place means to access its contents on a menu bar and/or to launch window for convenience without cluttering the
                    'pallettes that dont need them by not including controls for the popup unless needed

                    MyBase.Parse(saved, False)
                    ParseControlsOnClick = True

                    success = True
                End If

            End If

        Catch ex As Exception
            ' An exception also leaves success False, so the fallback below still runs.
            Helper.ReportError(ex, "There was an error in CodeVBA. This may be due to a programming bug.", "", "The action you requested was not performed.")
        End Try

        'if for some reson reading from an external file failed, 
        'just treat this as a popup definition that has no children defined here
        If Not success Then MyBase.Parse(saved)

    End Sub

End Class
