' Keeps one operation at a time per instance: GetLock sets _locked under _sync and throws if it is
' already set, and disposing the returned Lock clears it, so callers hold the lock in a Using
' block.
Namespace GARMERIA
Friend Class Locker
	Private _sync As New Object()
	Private _locked As Boolean = False

	Public Function GetLock() As IDisposable
		SyncLock _sync
			If _locked Then
				Throw New InvalidOperationException("Another operation is already in progress. To run parallel tasks create new instance for each task.")
			End If
			_locked = True
			Return New [Lock](Me)
		End SyncLock
	End Function

	Private Class [Lock]
		Implements IDisposable
		Private _owner As Locker

		Public Sub New(ByVal owner As Locker)
			_owner = owner
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			SyncLock _owner._sync
				_owner._locked = False
			End SyncLock
		End Sub
	End Class

End Class
End Namespace
