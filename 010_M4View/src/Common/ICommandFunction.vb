Namespace Common

    'https://www.codeproject.com/Articles/33182/MVVM-Pattern-in-WPF-Step-by-Step

    Public Delegate Sub ICommandFunction(ByVal parameter As Object)
End Namespace
