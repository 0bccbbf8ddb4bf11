Namespace Hash.Tiger.DLL

Module TigerTreeDLL
    '===================================================
    'Public API Calls from tt.dll
    '===================================================

    'Initialize tigertree engine.
    'tt_context *thecontext;
    'tt_init(thecontext);
    Public Declare Sub tt_init Lib "DalbeBex.DLL" _
        Alias "tt_init_thunk" (ByRef TheContext As IntPtr)

    'Free tigertree engine and context
    'tt_context *thecontext;
    'tt_deinit(thecontext);
    Public Declare Sub tt_deinit Lib "DalbeBex.DLL" _
        Alias "tt_deinit_thunk" (ByRef TheContext As IntPtr)

    'Update tigertree engine
    'tt_update(thecontext, message, length);
    Public Declare Sub tt_update Lib "DalbeBex.DLL" _
        Alias "tt_update_thunk" (ByVal TheContext As IntPtr, ByVal buffer() As Byte, ByVal len As Integer)

    'Finalize tigertree engine
    'tt_digest(thecontext, s);
    Public Declare Sub tt_digest Lib "DalbeBex.DLL" _
        Alias "tt_digest_thunk" (ByVal TheContext As IntPtr, ByVal s() As Byte)

    ' The original syntax was TIGER_HASH_SIZE *res to return a result, returned as an array
    ' I've changed the following declarations to pass the value in r, in anticipation of 
    ' AnyByRef work in VB.NET that allows byte arrays and ptrs to be passed back and forth easier.
    ' However, the syntax here is still to return a result.

    'Hash a single byte string with the tree
    'Tiger((unsigned char *)c, 1, r);
    ' void tiger(unsigned char const* str, unsigned long Length, byte* res);
    Public Declare Sub tiger Lib "DalbeBex.DLL" _
        Alias "tiger_thunk" (ByVal str() As Byte, ByRef Length As Int64, ByVal res() As Byte)

End Module

End Namespace
