''' <summary>
''' Form whose Browser control ClassUpdate.WaitSec polls until a page finishes loading.
''' </summary>
Public Class BrowserForm

End Class
