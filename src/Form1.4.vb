Imports TalvaLin.UpdateManager
Imports TalvaLin.VM
Imports System.Text.Json
Imports Tesseract
Imports TalvaLin.Licensing

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Declared WithEvents so methods with Handles clauses attach to whatever instance is assigned
    ''' here; assigning a new item moves those handlers off the old one.
    ''' </summary>

End Class
