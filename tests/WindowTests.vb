Imports System.Windows.Forms

''' <summary>
''' The window helpers, on forms shown under xvfb, through the stand-in's window part.
''' </summary>
Public Class WindowTests
   Private Declare Function GetWindowLongW Lib "coredll" (ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
   Private Declare Function SetWindowLongW Lib "coredll" (ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer

   ''' <summary>
   ''' xUnit builds a new instance for each test, but Start registers the host only on its first
   ''' call.
   ''' </summary>
   Public Sub New()
      WindowHost.Start()
   End Sub

   ''' <summary>
   ''' DoEvents lets the shown form and its controls get handles and join Application.OpenForms
   ''' before the helpers look them up.
   ''' </summary>
   Private Shared Function ShowForm(ByVal wText As String, ByVal ParamArray wControls() As Control) As Form
      Dim wForm As New Form With {.Text = wText}
      wForm.Controls.AddRange(wControls)
      wForm.Show()
      Application.DoEvents()
      Return wForm
   End Function

   <Fact>
   Public Sub GetHandleReturnsTheHandleAndKeepsCapture()
      Dim wButton As New Button
      Using wForm As Form = ShowForm("Handles", New TextBox, wButton)
         ' GetHandle must return the window's own handle and leave Capture as it was: still False
         ' on the form and still True on the captured button.
         Assert.Equal(wForm.Handle, Tools.GetHandle(wForm))
         Assert.False(wForm.Capture)
         wButton.Capture = True
         Assert.Equal(wButton.Handle, Tools.GetHandle(CType(wButton, Control)))
         Assert.True(wButton.Capture)
         ' Capture is released before disposing so that no later capture search finds this button.
         wButton.Capture = False
      End Using
      ' Both overloads reject Nothing with ArgumentException.
      Assert.Throws(Of ArgumentException)(Function() Tools.GetHandle(CType(Nothing, Form)))
      Assert.Throws(Of ArgumentException)(Function() Tools.GetHandle(CType(Nothing, Control)))
   End Sub

   <Fact>
   Public Sub GetWindowsListsTheOpenForms()
      Using wAlpha As Form = ShowForm("Alpha"), wBeta As Form = ShowForm("Beta")
         ' The hidden form is still listed, with Visible False. The Collection is 1-based, so the
         ' items are 1 and 2.
         wBeta.Hide()
         Dim wWindows As Collection = SystemTask.GetWindows(wAlpha)
         Assert.Equal(2, wWindows.Count)
         Dim wFirst As SystemTask.Window = wWindows(1), wSecond As SystemTask.Window = wWindows(2)
         Assert.Equal({wAlpha.Handle, wBeta.Handle}, {wFirst.Handle, wSecond.Handle})
         Assert.Equal({"Alpha", "Beta"}, {wFirst.Text, wSecond.Text})
         Assert.Equal({True, False}, {wFirst.Visible, wSecond.Visible})
         ' wSecond was fetched before this change but reports the new 600-character title. So Text
         ' is read at the time of access and is not cut short.
         wBeta.Text = New String("b"c, 600)
         Assert.Equal(wBeta.Text, wSecond.Text)
      End Using
      Assert.Throws(Of ArgumentException)(Function() SystemTask.GetWindows(Nothing))
   End Sub

   <Fact>
   Public Sub ListviewToolsSizeColumnsAndSetStyles()
      ' The widths 5 and 300 force Autosize to change both columns. FullRowSelect is True so the
      ' test can check that SetGridLines keeps it, and MultiSelect is False so SetMultiSelect has
      ' to turn it on.
      Dim wList As New ListView With {.View = View.Details, .FullRowSelect = True, .MultiSelect = False}
      wList.Columns.Add("A", 5)
      wList.Columns.Add("Name", 300)
      wList.Items.Add(New ListViewItem({"A rather long first cell", "B"}))
      Using wForm As Form = ShowForm("List", wList)
         Assert.True(ListviewTools.Autosize(wList))
         Assert.NotEqual(5, wList.Columns(0).Width)
         Assert.NotEqual(300, wList.Columns(1).Width)
         Assert.True(ListviewTools.SetGridLines(wList))
         Assert.True(wList.GridLines)
         Assert.True(wList.FullRowSelect)
         Assert.True(ListviewTools.SetMultiSelect(wList))
         Assert.True(wList.MultiSelect)
      End Using
   End Sub

   <Fact>
   Public Sub TextBoxNumericAndFloatingWindowSetStyles()
      Dim wBox As New TextBox
      Using wForm As Form = ShowForm("Floating", wBox)
         ' The -16 index is GWL_STYLE, whose value WindowHost keeps for each handle. This seeds a
         ' known style before the helper runs.
         SetWindowLongW(wBox.Handle, -16, &H50010000)
         Assert.True(Tools.SetTextBoxNumeric(wBox))
         ' The expected style is the seeded one with &H2000 added, so the other bits must be kept.
         Assert.Equal(&H50012000, GetWindowLongW(wBox.Handle, -16))

         Tools.SetFlottingWindow(wForm, New Point(10, 20), New Size(200, 100))
         Assert.Equal(FormBorderStyle.None, wForm.FormBorderStyle)
         Assert.False(wForm.ControlBox)
         Assert.Equal(New Point(10, 20), wForm.Location)
         Assert.Equal(New Size(200, 100), wForm.Size)
         ' The form's style is checked exactly after SetFlottingWindow.
         Assert.Equal(&H80C00000, GetWindowLongW(wForm.Handle, -16))
      End Using
   End Sub
End Class
