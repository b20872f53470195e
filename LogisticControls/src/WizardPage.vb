''' <summary>
''' One page of a Wizard; the wizard docks it to fill itself while it is selected.
''' </summary>
Public Class WizardPage
    Inherits Panel

End Class
