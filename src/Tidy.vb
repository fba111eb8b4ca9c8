''' <summary>
''' Declarations of the HTML Tidy C library (libtidy 5.6) that CreateXHTML calls.
''' </summary>
Module Tidy
    ''' <summary>
    ''' Tidy's byte buffer; Tidy writes into it and bp points at its bytes.
    ''' </summary>
    Public Structure TidyBuffer
        Public allocator As IntPtr
        Public bp As IntPtr
        Public size As UInteger
        Public allocated As UInteger
        Public [next] As UInteger
    End Structure

    Public Enum TidyOption
        TidyXhtmlOut = 97
    End Enum

    Declare Function tidyCreate Lib "tidy" () As IntPtr
    ' tidyBufAlloc returns nothing in C; CreateXHTML keeps the value it is given but never reads it.
    Declare Function tidyBufAlloc Lib "tidy" (ByRef buf As TidyBuffer, ByVal allocSize As UInteger) As Integer
    Declare Function tidySetErrorBuffer Lib "tidy" (ByVal tdoc As IntPtr, ByRef errbuf As TidyBuffer) As Integer
    Declare Function tidyOptSetBool Lib "tidy" (ByVal tdoc As IntPtr, ByVal optId As TidyOption, ByVal val As Integer) As Integer
    Declare Function tidyParseString Lib "tidy" (ByVal tdoc As IntPtr, ByVal content As String) As Integer
    Declare Function tidyCleanAndRepair Lib "tidy" (ByVal tdoc As IntPtr) As Integer
    Declare Function tidySaveBuffer Lib "tidy" (ByVal tdoc As IntPtr, ByRef outbuf As TidyBuffer) As Integer
    Declare Sub tidyBufFree Lib "tidy" (ByRef buf As TidyBuffer)
    Declare Sub tidyRelease Lib "tidy" (ByVal tdoc As IntPtr)
End Module
