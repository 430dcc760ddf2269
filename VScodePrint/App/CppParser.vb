Namespace App
''' <summary>
''' Splits C and C++ source lines into coloured runs. The rules come from the language's entry in
''' the language definition file, so the walk over the lines is SharpParser's.
''' </summary>
Friend Class CppParser
    Inherits SharpParser
End Class
End Namespace
