' Declares iControl as a public class with no members, compiled under strict typing.
Option Strict On
Option Explicit On

Imports EvtaTra.Utilities

Public Class iControl

End Class
