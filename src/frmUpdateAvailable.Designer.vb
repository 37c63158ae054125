Partial Class frmUpdateAvailable
    Inherits Form

End Class
