' An empty public class that imports two namespaces and declares no members.
Imports DMCoiCom_NET
Imports DMInterfaces

Public Class iVBLibProduct2


End Class
