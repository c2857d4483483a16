Namespace GenericUI

End Namespace
