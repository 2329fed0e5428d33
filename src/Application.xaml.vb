' Empty WPF application class; resource strings are imported under the alias T.
Imports T = Playr.My.Resources.StringsAndOther

Public Class Application

End Class
