' Code-behind class for the NodeAssign view, holding no code itself.
Imports System.Windows.Controls

Public Class NodeAssign

End Class
