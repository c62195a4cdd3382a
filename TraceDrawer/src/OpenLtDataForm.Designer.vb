Partial Class OpenLTDataForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents _halflifeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
End Class
