Namespace Cylaza.Mediware.CAS.Domain
    'What a Retrieve takes; a new one filters nothing.
    Public Class Criteria
    End Class
End Namespace
