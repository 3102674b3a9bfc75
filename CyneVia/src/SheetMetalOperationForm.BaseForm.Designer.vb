Partial Class SheetMetalOperationForm
    Inherits System.Windows.Forms.Form

End Class
