'This class is not important for the control at all.
'Its just a placeholder. The odject does absolutely nothing

<System.ComponentModel.Designer("System.Windows.Forms.Design.ParentControlDesigner,System.Design", GetType(System.ComponentModel.Design.IDesigner))> _
Public Class OutlookbarItems

    ''' <summary>
    ''' The designer attribute lets controls be dropped into this panel at design time.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

End Class
