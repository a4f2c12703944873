''' <summary>
''' Holds one component's name, type and procedures, plus a separate list of XML elements that no
''' code in this file fills.
''' </summary>
Class VB6Module
 Inherits System.Object

#Region "Constructors"
    ''' <summary>
    ''' Creates a new instance of the VB6Module class.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub New()
        Me.Name = String.Empty
        Me.Procedures = New List(Of Procedure)
        Me.XProcedures = New List(Of Xml.Linq.XElement)
    End Sub

    ''' <summary>
    ''' Creates a new instance of the VB6Module class, retrieving procedures
    ''' </summary>
    ''' <param name="component">VBComponent to retrieve procedures from</param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal component As VBIDE.VBComponent)
        Me.Name = String.Empty
        Me.Procedures = New List(Of Procedure)
        Me.XProcedures = New List(Of Xml.Linq.XElement)
        Me.Name = component.Name
        Me.Type = component.Type
        GetProcedures(component.CodeModule)
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Gets procedures for the component
    ''' </summary>
    ''' <param name="codeModule">Module to get from</param>
    ''' <remarks></remarks>
    Friend Sub GetProcedures(ByVal codeModule As VBIDE.CodeModule)
        ' A new list is used so that calling this again replaces the procedures instead of
        ' appending duplicates.
        Me.Procedures = New List(Of Procedure) 'can reset it here

        Dim lineCount As Integer = 1
        Dim procKind As VBIDE.vbext_ProcKind
        While (lineCount < codeModule.CountOfLines)
            ' An empty name means the line lies outside any procedure, such as the declarations
            ' section.
            Dim name As String = codeModule.ProcOfLine(lineCount, procKind)
            If name <> "" Then
                ' Property Get, Let and Set can share one name, so the kind passed to
                ' ProcCountLines is what tells them apart.
                procKind = Helper.CorrectProcType(codeModule, name, lineCount)
                Dim procedure As New Procedure(codeModule, name)
                Me.Procedures.Add(procedure)
                lineCount += codeModule.ProcCountLines(name, procKind)
            Else
                lineCount += 1
            End If
        End While
    End Sub
#End Region

#Region "Properties"
    Friend Property Name() As String

    Friend Property Procedures As List(Of Procedure)

    Friend Property Type As VBIDE.vbext_ComponentType

    Friend Property XProcedures As List(Of Xml.Linq.XElement)
#End Region

End Class
