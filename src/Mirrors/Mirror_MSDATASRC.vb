' An empty nested class pairs MSDATASRC.DataSource with the translation Object.
Imports VBLibrary

Namespace Mirrors
Public Class Mirror_MSDATASRC
  <VB6Object("MSDATASRC.DataSource"), VB6Translate("Object")> Public Class DataSource
  End Class
End Class
End Namespace
