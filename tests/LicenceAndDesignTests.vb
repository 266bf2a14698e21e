Imports System.ComponentModel.Design
Imports System.Drawing.Design

''' <summary>
''' Covers licensing, the About dialog, design-time support and the slider icons.
''' </summary>
Public Class LicenceAndDesignTests
    <Fact>
    Public Sub ATrendWithoutALicenceIsRefused()
        ' A bare constructor call must throw LicenseException; the other tests build Trends
        ' through NewTrend or ShownTrend.
        Assert.Throws(Of LicenseException)(Function() New Trend())
    End Sub

    ' Runs check on the next modal dialog once it shows, then closes it.
    Private Sub CheckDialogWhenShown(ByVal check As Action(Of Form))
        ' A Windows Forms Timer ticks on the UI thread, and a modal dialog keeps pumping messages,
        ' so the tick runs while the dialog is open. Stopping the timer first keeps a later tick
        ' from closing another dialog, and Close lets the call under test return.
        Dim tmr As New Timer With {.Interval = 50}
        AddHandler tmr.Tick, Sub()
                                 For Each frm As Form In Application.OpenForms
                                     If frm.Modal Then
                                         tmr.Stop()
                                         check(frm)
                                         frm.Close()
                                         Exit For
                                     End If
                                 Next
                             End Sub
        tmr.Start()
    End Sub

    <Fact>
    Public Sub ShowsTheAboutDialog()
        Dim sText As String = ""
        ' Joining the text of every control lets the name and version be found in the label.
        CheckDialogWhenShown(Sub(frm) sText = String.Join(" ", frm.Controls.Cast(Of Control).Select(Function(c) c.Text)))
        NewTrend().selvenoShowAbout()
        Dim asmName As AssemblyName = GetType(Trend).Assembly.GetName()
        Assert.Contains(asmName.Name, sText)
        Assert.Contains(asmName.Version.ToString(), sText)
    End Sub

    <Fact>
    Public Sub HasADesignerAndAComponentEditor()
        Dim t As Trend = NewTrend()
        Assert.IsType(Of Design.TrendDesigner)(TypeDescriptor.CreateDesigner(t, GetType(IDesigner)))
        Dim oEditor As Design.TrendComponentEditor = TypeDescriptor.GetEditor(t, GetType(ComponentEditor))
        Dim oSelected As Object = Nothing
        CheckDialogWhenShown(Sub(frm) oSelected = frm.Controls.OfType(Of PropertyGrid).Single().SelectedObject)
        ' Closing the property grid dialog without an edit makes EditComponent return False, and
        ' the grid must have shown t.
        Assert.False(oEditor.EditComponent(t))
        Assert.Same(t, oSelected)
        ' Calling the protected OnPropertyValueChanged by reflection imitates an edit, after which
        ' EditComponent returns True.
        CheckDialogWhenShown(Sub(frm) GetType(PropertyGrid).GetMethod("OnPropertyValueChanged", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(frm.Controls.OfType(Of PropertyGrid).Single(), {New PropertyValueChangedEventArgs(Nothing, Nothing)}))
        Assert.True(oEditor.EditComponent(t))
        ' The collection editor of each item kind can make an item.
        For Each sName As String In {"Tracks", "Vars", "Legends", "Captions", "XBands", "Annotations", "Marks"}
            Dim oProperty As PropertyDescriptor = TypeDescriptor.GetProperties(t)(sName)
            Dim oCollectionEditor As Object = oProperty.GetEditor(GetType(UITypeEditor))
            ' CollectionItemType and CreateInstance are non-public members of the collection
            ' editor, so reflection reads the item type and builds one item of it.
            Dim tItem As Type = oCollectionEditor.GetType().GetProperty("CollectionItemType", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(oCollectionEditor)
            Assert.NotNull(oCollectionEditor.GetType().GetMethod("CreateInstance", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(oCollectionEditor, {tItem}))
        Next
    End Sub

    <Fact>
    Public Sub TheSlidersShowTheirIcons()
        Dim t As Trend = ShownTrend()
        t.cstRedraw()
        Dim cIcon As Color = Color.FromArgb(0, 0, 128)
        ' The icon color is checked inside the left X slider and inside the second Y slider of the
        ' scale.
        Assert.True(CountColor(t, CType(Field(t, "mi_rcLeftSld"), Rectangle), cIcon) > 0)
        Dim rcY() As Rectangle = GetType(ScaleItem).GetField("rcYDisplaySld", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(t.Tracks(0).Scales(0))
        Assert.True(CountColor(t, rcY(1), cIcon) > 0)
    End Sub
End Class
