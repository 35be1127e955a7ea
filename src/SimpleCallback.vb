''' <summary>
''' A method with no parameters and no result, queued onto the UI thread with BeginInvoke.
''' </summary>
Public Delegate Sub SimpleCallback()
