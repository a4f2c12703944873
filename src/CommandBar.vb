''
' Defines a props. for a menu bar
Public Class CommandBar
    Implements IDisposable
    ' Implement IDisposable.
    ' Do not make this method virtual.
    ' A derived class should not be able to override this method.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Take yourself off the Finalization queue 
        ' to prevent finalization code for this object
        ' from executing a second time.
        GC.SuppressFinalize(Me)
    End Sub
    Private _Controls As List(Of CommandBarControlMSO) = New List(Of CommandBarControlMSO)
    Friend Property Controls() As List(Of CommandBarControlMSO)
        Get
            Return _Controls
        End Get

        Set(ByVal value As List(Of CommandBarControlMSO))
            _Controls = value
        End Set
    End Property

    Private _TraceElement As XElement = Nothing
    Friend Property TraceElement() As XElement
        Get
            Return _TraceElement
        End Get
        Set(ByVal value As XElement)
            _TraceElement = value
        End Set
    End Property

    Private _commandBar As Office.CommandBar
    Friend Property OfficeBar() As Office.CommandBar
        Get
            Return _commandBar
        End Get

        Set(ByVal value As Office.CommandBar)
            _commandBar = value
        End Set
    End Property

    ''
    ' Create new instance of this command bar
    Friend Sub New(ByVal element As XElement)
        ' The Name attribute is required, since its value is read without a check.
        Dim cbName As String = element.Attribute("Name").Value
        Dim cbPosition As Office.MsoBarPosition = Office.MsoBarPosition.msoBarTop
        ' A failed lookup counts as not found. An existing bar with the same name is reused as it
        ' is: no controls are parsed and no trace node is written.
        Try
            OfficeBar = Connect.CurrentVBE.CommandBars(cbName)
        Catch ex As Exception
        End Try

        If OfficeBar IsNot Nothing Then
            Exit Sub
        End If

        If element.Attribute("Position") IsNot Nothing Then
            ' Position holds the numeric MsoBarPosition value, and msoBarTop is used when the
            ' attribute is absent.
            cbPosition = CType(CInt(element.Attribute("Position").Value), Office.MsoBarPosition)
        End If

        ' The final True makes the bar temporary, so Office removes it when the host closes. The
        ' position is set separately afterwards.
        OfficeBar = Connect.CurrentVBE.CommandBars.Add(cbName, Type.Missing, Type.Missing, True)
        OfficeBar.Position = cbPosition

        ' Tracing is active only while the flag file exists. Each newly created bar adds a node
        ' with its name and a time such as 14:03:07.125.
        If System.IO.File.Exists(AppSettings.TraceFileFlag) Then
            TraceElement = New XElement("node", _
                            New XAttribute("Caption", cbName), _
                            New XAttribute("Time", DateTime.Now.ToString("HH:mm:ss.fff")))
            AppToolbar.TraceDocument.Add(TraceElement)
        End If

        ' Each child element becomes one control, added in document order before the bar is made
        ' visible.
        Parse(element)
        OfficeBar.Visible = True
    End Sub

    Private Sub Parse(ByVal element As XElement)
        For Each child As XElement In element.Elements
            Dim cbcm As New CommandBarControlMSO(child, Me)
            Controls.Add(cbcm)
        Next
    End Sub

    ' Track whether Dispose has been called.
    Private disposed As Boolean = False

    ''' <summary>
    ''' A second call does nothing. When disposing is True, each control is disposed and Controls
    ''' becomes Nothing, so the list cannot be used afterwards. The Office bar reference is only
    ''' released, not deleted. The finalizer path touches no managed objects.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Check to see if Dispose has already been called.
        If Not Me.disposed Then
            ' If disposing equals true, dispose all managed 
            ' and unmanaged resources.
            If disposing Then
                ' Dispose of managed resources.
                For Each cbcm As CommandBarControlMSO In Controls
                    cbcm.Dispose()
                    cbcm = Nothing
                Next
                Controls = Nothing
                If _commandBar IsNot Nothing Then
                    _commandBar = Nothing
                End If
            End If
            ' Note that this is not thread safe.
        End If
        Me.disposed = True
    End Sub

    ' This destructor will run only if the Dispose method
    ' does not get called.
    ' It gives your base class the opportunity to finalize.
    ' Do not provide destructors in types derived from this class.
    Protected Overrides Sub Finalize()
        ' Do not re-create Dispose clean-up code here.
        ' Calling Dispose(false) is optimal in terms of
        ' readability and maintainability.
        Dispose(False)
        MyBase.Finalize()
    End Sub
End Class
