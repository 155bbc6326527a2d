Option Strict On
Option Explicit On

Imports DMUtilities.ColumnNameUtils
Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop

''' <summary>
''' Class with exntension methods that are used by the linkedIem wizard to parse,
''' and convert MS Powerpoint linked items to and from PresLink structures.
''' </summary>
Public Class LinkedItemWizardUtilities

End Class
