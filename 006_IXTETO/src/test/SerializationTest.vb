' Holds an empty test entry point that does nothing when called.
Namespace test

Module SerializationTest
	Public Sub MMain()
	End Sub
End Module

End Namespace
