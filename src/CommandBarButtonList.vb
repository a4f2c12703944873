''' <summary>
''' Supplies the items for pop-up menus: fixed VBA type lists held in shared fields, and lists that
''' CreateList builds on demand from the current procedure's labels, the project's classes or a
''' comma-separated literal. Caption turns an item into menu text with an ampersand before its
''' shortcut letter. The ListName constants are the names callers pass to select a list.
''' </summary>
Public Class CommandBarButtonList

#Region "Constants"

    Friend Const ListNameVbaTypes As String = "VbaTypes"
    Friend Const ListNameVbaTypesEx As String = "VbaTypesEx"
    Friend Const ListNameTables As String = "Tables"
    Friend Const ListNameQueries As String = "Queries"
    Friend Const ListNameForms As String = "Forms"
    Friend Const ListNameReports As String = "Reports"
    Friend Const ListNameWorksheets As String = "Worksheets"

    Friend Const ListNameNamedRanges As String = "NamedRanges"

    Friend Const ListNameClasses As String = "Classes"
    Friend Const ListNameProcedureLabels As String = "Labels"

    ''' <summary>
    ''' A structure, so Union and other default comparisons match items by their field values.
    ''' </summary>
    Friend Structure PopListItem
        Public Name As String
        Public ShortCutKey As String
        Public IconFile As String
    End Structure


    ''' <summary>
    ''' Each ShortCutKey is a letter found in its Name, as Caption requires, and the letters stay
    ''' distinct across all thirteen items of VbaTypesEx2.
    ''' </summary>
    Friend Shared VbaTypes As List(Of PopListItem) = New List(Of PopListItem) From { _
                                    New PopListItem() With {.Name = "String", .ShortCutKey = "S", .IconFile = ""},
                                    New PopListItem() With {.Name = "Byte", .ShortCutKey = "Y", .IconFile = ""},
                                    New PopListItem() With {.Name = "Boolean", .ShortCutKey = "B", .IconFile = ""},
                                    New PopListItem() With {.Name = "Integer", .ShortCutKey = "I", .IconFile = ""},
                                    New PopListItem() With {.Name = "Long", .ShortCutKey = "L", .IconFile = ""},
                                    New PopListItem() With {.Name = "Single", .ShortCutKey = "G", .IconFile = ""},
                                    New PopListItem() With {.Name = "Double", .ShortCutKey = "D", .IconFile = ""},
                                    New PopListItem() With {.Name = "Currency", .ShortCutKey = "C", .IconFile = ""},
                                    New PopListItem() With {.Name = "Date", .ShortCutKey = "T", .IconFile = ""},
                                    New PopListItem() With {.Name = "Variant", .ShortCutKey = "V", .IconFile = ""}
                                }


    Friend Shared VbaTypesAddition As List(Of PopListItem) = New List(Of PopListItem) From { _
                                    New PopListItem() With {.Name = "Object", .ShortCutKey = "O", .IconFile = ""},
                                    New PopListItem() With {.Name = "Collection", .ShortCutKey = "N", .IconFile = ""}
                                }

    Friend Shared VbaTypesAddition2 As List(Of PopListItem) = New List(Of PopListItem) From { _
                                    New PopListItem() With {.Name = "Array", .ShortCutKey = "A", .IconFile = ""}
                                }

    ''' <summary>
    ''' Shared initializers run in declaration order, so these must stay below the lists they
    ''' combine; Union keeps the first list's order and drops items equal in every field, giving 12
    ''' items here and 13 in VbaTypesEx2.
    ''' </summary>
    Friend Shared VbaTypesEx As List(Of PopListItem) = VbaTypes.Union(VbaTypesAddition).ToList()
    Friend Shared VbaTypesEx2 As List(Of PopListItem) = VbaTypesEx.Union(VbaTypesAddition2).ToList()

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' If the name already holds "&amp;" followed by the key, ignoring case, it is returned
    ''' unchanged; otherwise an ampersand goes before the first occurrence of the key, so "Single"
    ''' with key "G" becomes "Sin&amp;gle". An empty key puts "&amp;" at the front unless the name
    ''' already contains "&amp;".
    ''' </summary>
    Friend Shared Function Caption(ByVal item As PopListItem) As String
        Dim ret As String = item.Name

        If Not ret.ToLower.Contains("&" & item.ShortCutKey.ToLower) Then
            Dim ind As Integer = ret.IndexOf(item.ShortCutKey, StringComparison.InvariantCultureIgnoreCase)
            ret = ret.Substring(0, ind) & "&" & ret.Substring(ind)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Labels are listed only when the cursor is inside a procedure; any other name containing a
    ''' comma is split into literal items, and a name matching no case and holding no comma gives an
    ''' empty list. The result is sorted, so "Yes,No" yields "No" with key N and "Yes" with key Y.
    ''' </summary>
    Friend Shared Function CreateList(ByVal listName As String) As List(Of PopListItem)
        Dim assignShortcutKeys As Boolean = False
        Dim itemNames As New List(Of String)
        Dim ret As New List(Of PopListItem)

        Select Case listName
            Case ListNameProcedureLabels
                If CodeContext.CurrentLine.PositionInProcedure Then
                    If CodeContext.CurrentLine.Procedure IsNot Nothing Then
                        For Each l As Label In CodeContext.CurrentLine.Procedure.Labels
                            itemNames.Add(l.Name)
                        Next
                        itemNames.Sort()
                    End If
                End If

            Case ListNameClasses
                itemNames = Helper.GetClasses

            Case Else
                If listName.Contains(",") Then
                    assignShortcutKeys = True
                    itemNames = listName.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries).ToList()
                End If
        End Select

        ' Sorting happens before the Trim below, so a leading space left by ", " counts in the
        ' order.
        itemNames.Sort()

        For Each n As String In itemNames

            Dim item = New PopListItem With {.Name = n.Trim(), .ShortCutKey = "", .IconFile = ""}

            If assignShortcutKeys Then
                ' An item already holding "&" keeps an empty key, which Caption then leaves
                ' unchanged.
                If item.Name.IndexOf("&") = -1 Then
                    item.ShortCutKey = item.Name.Substring(0, 1)
                End If
            End If

            ret.Add(item)

        Next

        Return ret
    End Function

#End Region

End Class
