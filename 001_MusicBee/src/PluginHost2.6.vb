' Declares the delegate signatures, callback tables and interop structures that PluginHost2 works
' with. CueRange and ManagedCallbacks each begin with two 16-bit fields, Version and Revision,
' followed by numbered callback slots. Their first 66 slots line up one to one, and where
' ManagedCallbacks takes or returns String, CueRange mostly takes an LPWStr or returns an IntPtr.
' Delegates marked Cdecl with MarshalAs attributes describe calls across the unmanaged boundary,
' NativeInitResult is a flat record of pointers and integers, and SyncFlags is a bit set. A slot
' is identified by its position, not its name.
Imports System.Runtime.InteropServices

Partial Friend NotInheritable Class PluginHost2
    ''' <summary>
    ''' Has no MarshalAs attributes, so its strings follow the default marshaling rules if the
    ''' delegate is ever turned into a function pointer. Slot 110 of ManagedCallbacks has this type.
    ''' </summary>
    Private Delegate Function StringIntTest(p0 As String, p1 As Int32) As Boolean
    Private Delegate Function StringIntConverter(p0 As String, p1 As Int32) As String
    ''' <summary>
    ''' Many delegates here share one signature, for example StringSupplier through StringSupplierJ
    ''' and BoolSupplierB through BoolSupplierN. They are still distinct types, so a slot typed
    ''' BoolSupplierK cannot hold a BoolSupplierJ instance without wrapping it in a new delegate.
    ''' Changing a slot's type means constructing the matching delegate.
    ''' </summary>
    Private Delegate Function StringSupplier() As String
    Private Delegate Function StringTest(p0 As String) As Boolean
    Private Delegate Function BoolTest(p0 As Boolean) As Boolean
    Private Delegate Function BoolSupplier() As Boolean
    Private Delegate Function StringPairIntTest(p0 As String, p1 As String, p2 As Int32) As Boolean
    ''' <summary>
    ''' Cdecl means the caller removes the arguments from the stack, as C-style functions expect.
    ''' The four strings cross as null-terminated UTF-16 pointers, and the result is a raw address
    ''' that managed code must convert or pass on itself.
    ''' </summary>
    <UnmanagedFunctionPointer(System.Runtime.InteropServices.CallingConvention.Cdecl)> Private Delegate Function ChannelMap(<MarshalAs(UnmanagedType.LPWStr)> p0 As String, <MarshalAs(UnmanagedType.LPWStr)> p1 As String, <MarshalAs(UnmanagedType.LPWStr)> p2 As String, <MarshalAs(UnmanagedType.LPWStr)> p3 As String) As IntPtr
    ''' <summary>
    ''' BoolSupplierNative and BoolSupplierAlt have identical shapes. ManagedCallbacks uses
    ''' BoolSupplierNative at slot 97, and both tables use BoolSupplierAlt at slot 27.
    ''' </summary>
    Private Delegate Function BoolSupplierNative() As Boolean
    Private Delegate Function BoolSupplierAlt() As Boolean
    Private Delegate Function IntToString(p0 As Int32) As String
    ''' <summary>
    ''' The Byte() argument is a managed array; slot 155 of ManagedCallbacks takes this signature.
    ''' </summary>
    Private Delegate Function StringIntBytesTest(p0 As String, p1 As Int32, p2 As Byte()) As Boolean
    ''' <summary>
    ''' Takes a RepeatMode, the type that BlySupplier returns; both tables place BlySupplier and
    ''' BlyTest at slots 31 and 32.
    ''' </summary>
    Private Delegate Function BlyTest(p0 As RepeatMode) As Boolean
    ''' <summary>
    ''' Passes a Bitmap and two EventHandler delegates as managed objects. This type fills slot 149
    ''' of ManagedCallbacks and has no counterpart in CueRange.
    ''' </summary>
    Private Delegate Function StringPairBitmapHandlers(p0 As String, p1 As String, p2 As Drawing.Bitmap, p3 As EventHandler, p4 As EventHandler) As Boolean
    Private Delegate Function StringSupplierAlt() As String
    ''' <summary>
    ''' Returns an address instead of a String. CueRange uses it at slots 14, 47 and 56, exactly
    ''' where ManagedCallbacks has StringSupplierAlt.
    ''' </summary>
    Private Delegate Function NativeHandleSupplier() As IntPtr
    Private Delegate Function IntSupplier() As Int32
    ''' <summary>
    ''' TpTest takes a PlaylistSetting and TpSupplier returns one; they fill slots 88 and 87 of
    ''' ManagedCallbacks.
    ''' </summary>
    Private Delegate Function TpTest(p0 As PlaylistSetting) As Boolean

    ''' <summary>
    ''' Callback table with 66 slots; slot N here matches slot N of ManagedCallbacks. Slot 12, for
    ''' example, is NativeStringIntToHandle here and StringIntToStringD there: the same String and
    ''' Int32 inputs, but the text arrives as an LPWStr and the result leaves as an IntPtr. Slots 15
    ''' to 38 use identical types in both tables.
    ''' </summary>
    Private Structure CueRange
        ''' <summary>
        ''' Structures default to sequential layout. When marshaled, the two Int16 fields take the
        ''' first 4 bytes and each delegate field becomes a function pointer after them. With
        ''' default packing, Callback1 sits at offset 4 in a 32-bit process and at offset 8 in a
        ''' 64-bit one, and each later slot is one pointer further on.
        ''' </summary>
        Public Version As Int16
        Public Revision As Int16
        Public Callback1 As NativeHandleAction
        Public Callback2 As NativeStringAction2
        Public Callback3 As NativeHandleSupplierH
        Public Callback4 As NativeHandleSupplierC
        Public Callback5 As IntAqpBveFunc
        Public Callback6 As BoolSupplierC
        Public Callback7 As NativeStringIntToHandleC
        Public Callback8 As NativeStringIntToHandleAlt
        Public Callback9 As NativeStringIntStringTest
        Public Callback10 As bn
        Public Callback11 As NativeStringIntToHandleB
        Public Callback12 As NativeStringIntToHandle
        Public Callback13 As NativeStringTest
        Public Callback14 As NativeHandleSupplier
        Public Callback15 As IntSupplierAlt
        Public Callback16 As IntTestAlt
        Public Callback17 As BiiSupplier
        ''' <summary>
        ''' Slots 18 to 24 share the BoolSupplierJ type and differ only by position, so swapping two
        ''' of them still compiles but changes which callback a caller reaches.
        ''' </summary>
        Public Callback18 As BoolSupplierJ
        Public Callback19 As BoolSupplierJ
        Public Callback20 As BoolSupplierJ
        Public Callback21 As BoolSupplierJ
        Public Callback22 As BoolSupplierJ
        Public Callback23 As BoolSupplierJ
        Public Callback24 As BoolSupplierJ
        Public Callback25 As FloatSupplier
        Public Callback26 As FloatTest
        Public Callback27 As BoolSupplierAlt
        Public Callback28 As BoolToBoolTest
        Public Callback29 As br
        Public Callback30 As BoolTestB
        Public Callback31 As BlySupplier
        Public Callback32 As BlyTest
        Public Callback33 As bl
        Public Callback34 As BoolTestE
        Public Callback35 As BoolSupplierM
        Public Callback36 As BoolTestC
        Public Callback37 As bc
        Public Callback38 As BoolTest
        Public Callback39 As NativeHandleSupplierG
        Public Callback40 As IntSupplier
        Public Callback41 As IntToNativeHandleB
        Public Callback42 As bj
        Public Callback43 As NativeHandleSupplierI
        Public Callback44 As NativeHandleSupplierD
        Public Callback45 As BoolSupplierL
        Public Callback46 As NativeStringTest
        Public Callback47 As NativeHandleSupplier
        ''' <summary>
        ''' Slots 48 to 50 are NativeStringTestB here and StringTestB in ManagedCallbacks: the same
        ''' single-string test, with the argument marshaled as LPWStr on this side.
        ''' </summary>
        Public Callback48 As NativeStringTestB
        Public Callback49 As NativeStringTestB
        Public Callback50 As NativeStringTestB
        Public Callback51 As BoolSupplierL
        Public Callback52 As BoolSupplierB
        Public Callback53 As NativeHandleSupplierB
        Public Callback54 As bf
        Public Callback55 As NativeStringTest
        Public Callback56 As NativeHandleSupplier
        Public Callback57 As NativeHandleSupplierF
        Public Callback58 As VoidAction
        Public Callback59 As AqgAction
        ''' <summary>
        ''' ToolStripItemFactory marks its two strings as LPWStr, while slot 60 of ManagedCallbacks
        ''' uses ToolStripItemFactoryB with plain String parameters. Both return a managed
        ''' ToolStripItem.
        ''' </summary>
        Public Callback60 As ToolStripItemFactory
        Public Callback61 As IntToNativeHandle
        ''' <summary>
        ''' Slots 62 to 64 return an IntPtr here, where ManagedCallbacks returns a String through
        ''' StringSupplierE.
        ''' </summary>
        Public Callback62 As NativeHandleSupplierE
        Public Callback63 As NativeHandleSupplierE
        Public Callback64 As NativeHandleSupplierE
        ''' <summary>
        ''' ThreadFormAction takes a ThreadStart and a Form in both tables, so this slot carries
        ''' managed objects even in the pointer-based table.
        ''' </summary>
        Public Callback65 As ThreadFormAction
        Public Callback66 As NativeStringAction
    End Structure

    Private Delegate Function IntToStringAlt(p0 As Int32) As String
    Private Delegate Sub GetPcmRawDataDelegate(p0 As IntPtr, p1 As Int32)
    Private Delegate Function StringSupplierB() As String
    Private Delegate Function BoolSupplierB() As Boolean
    ''' <summary>
    ''' All four parameters are ByRef, so the callee can replace the caller's array, string and both
    ''' cdq variables. Slot 156 of ManagedCallbacks uses this type.
    ''' </summary>
    Private Delegate Function RefListsTest(ByRef p0 As String(), ByRef p1 As String, ByRef p2 As cdq, ByRef p3 As cdq) As Boolean

    Private Delegate Function IntPairToString(p0 As Int32, p1 As Int32) As String
    Private Delegate Sub ThreadFormAction(p0 As Threading.ThreadStart, p1 As Windows.Forms.Form)
    Private Delegate Function NativeHandleSupplierB() As IntPtr
    Private Delegate Function StringSupplierC() As String
    Private Delegate Function IntPairTest(p0 As Int32, p1 As Int32) As Boolean
    ''' <summary>
    ''' Fills slots 128 and 138 of ManagedCallbacks. The ByRef String() lets the callee assign a new
    ''' array to the caller's variable.
    ''' </summary>
    Private Delegate Function BoolRefListTest(p0 As Boolean, ByRef p1 As String()) As Boolean
    Private Delegate Function StringToString(p0 As String) As String
    Private Delegate Function NativeHandleSupplierC() As IntPtr
    Private Delegate Function FloatArrayTest(p0 As Single()) As Boolean
    Private Delegate Function StringIntBoolTest(p0 As String, p1 As Int32, p2 As Boolean) As Boolean
    Private Delegate Function IntObjectTest(p0 As Int32, p1 As Object) As Boolean
    Private Delegate Function IntSupplierAlt() As Int32
    ''' <summary>
    ''' DspChain and NativeVoidActionB share this Cdecl shape with no arguments and no result;
    ''' VoidAction has the same shape with the default calling convention.
    ''' </summary>
    <UnmanagedFunctionPointer(System.Runtime.InteropServices.CallingConvention.Cdecl)> Private Delegate Sub DspChain()
    Private Delegate Function StringPairArrayToString(p0 As String, p1 As String, p2() As String) As String
    Private Delegate Function IntTest(p0 As Int32) As Boolean
    Private Delegate Function BoolSupplierC() As Boolean
    Private Delegate Function IntToStringB(p0 As Int32) As String
    Private Delegate Function BoolSupplierD() As Boolean
    Private Delegate Function StringPairToString(p0 As String, p1 As String) As String
    Private Delegate Function IntTestAlt(p0 As Int32) As Boolean
    Private Delegate Function IntToStringC(p0 As Int32) As String
    Private Delegate Function ToolStripItemFactory(<MarshalAs(UnmanagedType.LPWStr)> p0 As String, <MarshalAs(UnmanagedType.LPWStr)> p1 As String, p2 As EventHandler) As System.Windows.Forms.ToolStripItem
    Private Delegate Function StringBoolsTpToInt(p0 As String, p1 As Boolean, p2 As Boolean, p3 As PlaylistSetting) As Int32
    Private Delegate Function BoolSupplierE() As Boolean
    ''' <summary>
    ''' Cdecl, with five LPWStr strings and a Boolean. With no MarshalAs, a delegate Boolean crosses
    ''' as a 4-byte Win32 BOOL, so the native side must declare p4 as a 32-bit integer, not a 1-byte
    ''' bool.
    ''' </summary>
    <UnmanagedFunctionPointer(System.Runtime.InteropServices.CallingConvention.Cdecl)> Private Delegate Function DecoderState(<MarshalAs(UnmanagedType.LPWStr)> p0 As String, <MarshalAs(UnmanagedType.LPWStr)> p1 As String, <MarshalAs(UnmanagedType.LPWStr)> p2 As String, <MarshalAs(UnmanagedType.LPWStr)> p3 As String, p4 As Boolean, <MarshalAs(UnmanagedType.LPWStr)> p5 As String) As IntPtr
    Private Delegate Function IntToNativeHandle(p0 As Int32) As IntPtr
    Private Delegate Function IntToIntFunc(p0 As Int32) As Int32
    Private Delegate Function StringArraySupplier() As String()
    Private Delegate Function IntArrayRefTest(p0 As Int32, p1 As Int32(), ByRef p2 As String()) As Boolean
    Private Delegate Function BoolSupplierF() As Boolean
    Private Delegate Function StringRefArrayTest(p0 As String, ByRef p1 As String()) As Boolean
    Private Delegate Function StringRefArrayTestAlt(p0 As String, ByRef p1 As String()) As Boolean
    Private Delegate Function StringToStringAlt(p0 As String) As String
    Private Delegate Function BoolSupplierG() As Boolean
    Private Delegate Function StringSupplierD() As String
    Private Delegate Sub StringEventAction(p0 As String, p1 As EventHandler)
    Private Delegate Function TpSupplier() As PlaylistSetting
    Private Delegate Function IntTestB(p0 As Int32) As Boolean
    Private Delegate Function StringSupplierE() As String
    ''' <summary>
    ''' Fills slot 154 and hands back three values ByRef, an ArtworkSource2, a String and a Byte
    ''' array, besides its Boolean result.
    ''' </summary>
    Private Delegate Function StringBoolRefTest(p0 As String, p1 As Int32, p2 As Boolean, ByRef p3 As ArtworkSource2, ByRef p4 As String, ByRef p5 As Byte()) As Boolean
    Private Delegate Function IntResultDelegate() As Int32
    Private Delegate Function NativeHandleSupplierD() As IntPtr
    Private Delegate Sub StringAction(p0 As String)
    Private Delegate Function IntToIntFuncAlt(p0 As Int32) As Int32
    ''' <summary>
    ''' Slot 76 of ManagedCallbacks. Its DisplayArea argument is also taken, together with a
    ''' control, by ControlFinder in slot 77.
    ''' </summary>
    Private Delegate Function RectFromCeg(p0 As DisplayArea) As Drawing.Rectangle
    Private Delegate Function NativeHandleSupplierE() As IntPtr
    Private Delegate Function NativeStringIntToHandle(<MarshalAs(UnmanagedType.LPWStr)> p0 As String, p1 As Int32) As IntPtr
    Private Delegate Function StringArrayTest(p0 As String, p1 As String()) As Boolean
    Private Delegate Function NativeHandleSupplierF() As IntPtr
    Private Delegate Function StringIntToString(p0 As String, p1 As Int32) As String
    Private Delegate Function StringTestAlt(p0 As String) As Boolean
    Private Delegate Function BoolSupplierH() As Boolean
    ''' <summary>
    ''' Unlike ThreadFormAction, this form passes a ParameterizedThreadStart together with the
    ''' Object it will receive. Slot 98 of ManagedCallbacks uses it.
    ''' </summary>
    Private Delegate Sub ThreadAndFormAction(p0 As Threading.ParameterizedThreadStart, p1 As Object, p2 As System.Windows.Forms.Form)
    Private Delegate Function StringPairTest(p0 As String, p1 As String) As Boolean
    Private Delegate Function StringIntIntToString(p0 As String, p1 As Int32, p2 As Int32) As String
    Private Delegate Function StringSupplierF() As String
    Private Delegate Function StringIntToStringAlt(p0 As String, p1 As Int32) As String
    Private Delegate Function StringSupplierG() As String
    Private Delegate Function StringPairTestAlt(p0 As String, p1 As String) As Boolean
    Private Delegate Function StringIntStringTest(p0 As String, p1 As Int32, p2 As String) As Boolean
    Private Delegate Function ControlFinder(p0 As Windows.Forms.Control, p1 As DisplayArea) As Windows.Forms.Control
    Private Delegate Function BoolToBoolTest(p0 As Boolean) As Boolean
    Private Delegate Sub AqgAction(p0 As ChangeKind)
    Private Delegate Function IntArrayRefListTest(p0 As Int32(), ByRef p1 As String()) As Boolean
    Private Delegate Function NativeHandleSupplierG() As IntPtr
    Private Delegate Function NativeStringTest(<MarshalAs(UnmanagedType.LPWStr)> p0 As String) As Boolean
    Private Delegate Sub StringActionAlt(p0 As String)
    Private Delegate Sub FloatArrayBoolAction(p0 As Single(), p1 As Boolean)
    Private Delegate Function NativeStringIntToHandleAlt(<MarshalAs(UnmanagedType.LPWStr)> p0 As String, p1 As Int32) As IntPtr
    ''' <summary>
    ''' Carries no marshaling attributes, so its two strings follow the default rules like any other
    ''' managed delegate; it fills slot 113.
    ''' </summary>
    Private Delegate Function NativeIntStringTest(p0 As Int32, p1 As Int32, p2 As String, p3 As Int32, p4 As Int32, p5 As String) As Boolean
    Private Delegate Function StringTestB(p0 As String) As Boolean
    Private Delegate Function StringRefListTest(p0 As String, ByRef p1 As String()) As Boolean
    Private Delegate Function BoolSupplierI() As Boolean
    Private Delegate Function ControlSizeTest(p0 As Windows.Forms.Control, p1 As Drawing.Size, p2 As Boolean) As Boolean
    Private Delegate Function NativeHandleSupplierH() As IntPtr
    Private Delegate Function StringCdqTest(p0 As String, p1 As cdq) As Boolean

    ''' <summary>
    ''' Managed-side table with 175 slots. Slots 1 to 66 follow CueRange's order, and slots 67 to
    ''' 175 exist only here. New slots belong after Callback175, because inserting one shifts the
    ''' position and marshaled offset of every slot after it.
    ''' </summary>
    Private Structure ManagedCallbacks
        Public Version As Int16
        Public Revision As Int16
        Public Callback1 As NativeHandleAction
        Public Callback2 As StringActionAlt
        Public Callback3 As bm
        Public Callback4 As StringSupplierG
        Public Callback5 As IntAqpBveFunc
        Public Callback6 As BoolSupplierC
        Public Callback7 As StringIntToStringB
        Public Callback8 As StringIntToStringC
        Public Callback9 As bg
        Public Callback10 As StringTestD
        Public Callback11 As StringIntToStringAlt
        Public Callback12 As StringIntToStringD
        Public Callback13 As bp
        Public Callback14 As StringSupplierAlt
        Public Callback15 As IntSupplierAlt
        Public Callback16 As IntTestAlt
        Public Callback17 As BiiSupplier
        Public Callback18 As BoolSupplierJ
        Public Callback19 As BoolSupplierJ
        Public Callback20 As BoolSupplierJ
        Public Callback21 As BoolSupplierJ
        Public Callback22 As BoolSupplierJ
        Public Callback23 As BoolSupplierJ
        Public Callback24 As BoolSupplierJ
        Public Callback25 As FloatSupplier
        Public Callback26 As FloatTest
        Public Callback27 As BoolSupplierAlt
        Public Callback28 As BoolToBoolTest
        Public Callback29 As br
        Public Callback30 As BoolTestB
        Public Callback31 As BlySupplier
        Public Callback32 As BlyTest
        Public Callback33 As bl
        Public Callback34 As BoolTestE
        Public Callback35 As BoolSupplierM
        Public Callback36 As BoolTestC
        Public Callback37 As bc
        Public Callback38 As BoolTest
        Public Callback39 As StringSupplierI
        Public Callback40 As IntSupplier
        Public Callback41 As IntToStringD
        Public Callback42 As IntToStringAlt
        Public Callback43 As StringSupplierB
        Public Callback44 As StringSupplierD
        Public Callback45 As BoolSupplierL
        Public Callback46 As bp
        Public Callback47 As StringSupplierAlt
        Public Callback48 As StringTestB
        Public Callback49 As StringTestB
        Public Callback50 As StringTestB
        Public Callback51 As BoolSupplierL
        Public Callback52 As BoolSupplierB
        Public Callback53 As StringSupplierH
        Public Callback54 As bh
        Public Callback55 As bp
        Public Callback56 As StringSupplierAlt
        Public Callback57 As NativeHandleSupplierF
        Public Callback58 As VoidAction
        Public Callback59 As AqgAction
        Public Callback60 As ToolStripItemFactoryB
        Public Callback61 As IntToStringE
        Public Callback62 As StringSupplierE
        Public Callback63 As StringSupplierE
        Public Callback64 As StringSupplierE
        Public Callback65 As ThreadFormAction
        Public Callback66 As StringAction
        Public Callback67 As StringEventAction
        Public Callback68 As FontSupplier
        Public Callback69 As BoolSupplier
        Public Callback70 As IntSupplierC
        Public Callback71 As IntToString
        Public Callback72 As IntIntToStringC
        Public Callback73 As IntIntToStringB
        Public Callback74 As FloatArrayToInt
        Public Callback75 As FloatArrayTest
        Public Callback76 As RectFromCeg
        Public Callback77 As ControlFinder
        Public Callback78 As bk
        Public Callback79 As StringPairToString
        Public Callback80 As BoolSupplierE
        Public Callback81 As BoolSupplierD
        Public Callback82 As BoolSupplierK
        Public Callback83 As BoolSupplierF
        Public Callback84 As BoolSupplierN
        Public Callback85 As BoolSupplierH
        Public Callback86 As BoolTestD
        Public Callback87 As TpSupplier
        Public Callback88 As TpTest
        Public Callback89 As IntToIntFuncAlt
        Public Callback90 As bq
        Public Callback91 As IntToIntFunc
        Public Callback92 As IntToStringB
        Public Callback93 As StringSupplierD
        Public Callback94 As bo
        Public Callback95 As StringSupplierB
        Public Callback96 As BoolSupplierG
        Public Callback97 As BoolSupplierNative
        Public Callback98 As ThreadAndFormAction
        Public Callback99 As StringSupplier
        Public Callback100 As StringToStringAlt
        Public Callback101 As StringPairArrayToString
        Public Callback102 As StringArrayTestB
        Public Callback103 As StringDoubleToString
        Public Callback104 As bu
        Public Callback105 As StringToStringB
        Public Callback106 As bw
        Public Callback107 As bw
        Public Callback108 As StringSupplierF
        Public Callback109 As IntTestB
        Public Callback110 As StringIntTest
        Public Callback111 As ControlSizeTest
        Public Callback112 As IntObjectTest
        Public Callback113 As NativeIntStringTest
        Public Callback114 As IntPairTest
        Public Callback115 As StringIntIntToString
        Public Callback116 As StringSupplierC
        Public Callback117 As be
        Public Callback118 As bi
        Public Callback119 As IntTest
        Public Callback120 As IntArrayIntTest
        Public Callback121 As StringIntToStringD
        Public Callback122 As StringToString
        Public Callback123 As StringSupplierD
        Public Callback124 As StringSupplierD
        Public Callback125 As StringSupplierJ
        Public Callback126 As StringPairTestAlt
        Public Callback127 As StringBoolRefTest2
        Public Callback128 As BoolRefListTest
        Public Callback129 As StringArrayTest
        Public Callback130 As StringToStringC
        Public Callback131 As bv
        Public Callback132 As StringRefArrayTest
        Public Callback133 As StringRefArrayTest
        Public Callback134 As StringRefArrayTest
        Public Callback135 As StringIntArrayTest
        Public Callback136 As StringTest
        Public Callback137 As BoolSupplierI
        Public Callback138 As BoolRefListTest
        Public Callback139 As StringIntToString
        Public Callback140 As StringIntStringTest
        Public Callback141 As IntStringArrayRefTest
        Public Callback142 As IntRefObjectTest
        Public Callback143 As StringIntConverter
        Public Callback144 As StringTestC
        Public Callback145 As StringArrayDateRefTest
        Public Callback146 As StringIntArrayRefTest
        Public Callback147 As IntArrayRefListTest
        Public Callback148 As IntArrayRefTest
        Public Callback149 As StringPairBitmapHandlers
        Public Callback150 As StringIntStringBoolTest
        Public Callback151 As IntPairToString
        Public Callback152 As StringBoolsTpToInt
        Public Callback153 As StringIntBoolTest
        Public Callback154 As StringBoolRefTest
        Public Callback155 As StringIntBytesTest
        Public Callback156 As RefListsTest
        Public Callback157 As StringCdqTest
        Public Callback158 As bd
        Public Callback159 As StringPairIntTest
        Public Callback160 As RefArraysStringTest
        Public Callback161 As StringTestAlt
        Public Callback162 As StringPairTest
        Public Callback163 As BoolSupplierJ
        Public Callback164 As BoolSupplierJ
        Public Callback165 As StringRefListTest
        Public Callback166 As StringRefArrayTestAlt
        Public Callback167 As az
        Public Callback168 As StringRefTest
        Public Callback169 As StringIntRefTest
        Public Callback170 As ba
        Public Callback171 As StringToStringC
        Public Callback172 As bv
        Public Callback173 As StringPairToStringAlt
        Public Callback174 As IntToStringC
        Public Callback175 As FloatArrayBoolAction
    End Structure

    Private Delegate Function IntSupplierC() As Int32
    Private Delegate Function FloatTest(p0 As Single) As Boolean
    ''' <summary>
    ''' Cdecl function that takes one address and returns an Int32.
    ''' </summary>
    <UnmanagedFunctionPointer(System.Runtime.InteropServices.CallingConvention.Cdecl)> Private Delegate Function ConfigureNative(p0 As IntPtr) As Int32
    Private Delegate Function StringPairToStringAlt(p0 As String, p1 As String) As String
    Private Delegate Sub NativeStringAction(<MarshalAs(UnmanagedType.LPWStr)> p0 As String)
    Private Delegate Function NativeStringIntToHandleB(<MarshalAs(UnmanagedType.LPWStr)> p0 As String, p1 As Int32) As IntPtr
    ''' <summary>
    ''' StringBhrAction and NativeStringBhrAction share a String-plus-FileEvent shape; the native
    ''' one adds Cdecl and LPWStr marshaling for the string.
    ''' </summary>
    Private Delegate Sub StringBhrAction(p0 As String, p1 As FileEvent)
    Private Delegate Function IntStringArrayRefTest(p0 As Int32, p1 As String(), ByRef p2 As String()) As Boolean
    Private Delegate Function StringSupplierH() As String

    ''' <summary>
    ''' Flat record whose fields stay in declaration order when marshaled. The four IntPtr fields
    ''' take 16 bytes in a 32-bit process and 32 bytes in a 64-bit one, so the offset of every later
    ''' field depends on bitness, and a matching native definition must use pointer-sized types
    ''' there.
    ''' </summary>
    Private Structure NativeInitResult
        Public Version As Int16
        Public Source As SourceInfo
        ''' <summary>
        ''' Raw addresses rather than String fields, so marshaling copies no text. Reading them
        ''' needs an explicit Marshal conversion in the producer's encoding, after checking for a
        ''' zero pointer.
        ''' </summary>
        Public Text1 As IntPtr
        Public Text2 As IntPtr
        Public Text3 As IntPtr
        Public Text4 As IntPtr
        ''' <summary>
        ''' Five consecutive Int16 values occupy 10 bytes; any padding before Flags depends on the
        ''' size of PluginFlags.
        ''' </summary>
        Public Value1 As Int16
        Public Value2 As Int16
        Public Value3 As Int16
        Public Value4 As Int16
        Public Value5 As Int16
        Public Flags As PluginFlags
        ''' <summary>
        ''' Six Int32 fields, 24 bytes in total, close the record.
        ''' </summary>
        Public Number1 As Int32
        Public Number2 As Int32
        Public Number3 As Int32
        Public Number4 As Int32
        Public Number5 As Int32
        Public Number6 As Int32
    End Structure

    Private Delegate Function NativeStringTestB(<MarshalAs(UnmanagedType.LPWStr)> p0 As String) As Boolean
    Private Delegate Function BlySupplier() As RepeatMode
    Private Delegate Function IntAqpBveFunc(p0 As Int32, p1 As ArtworkRenderer, p2 As ColorRole) As Int32
    Private Delegate Function StringSupplierI() As String
    ''' <summary>
    ''' Fills slot 145. It takes a string array, a DateTime and an Int32 and hands back three string
    ''' arrays ByRef.
    ''' </summary>
    Private Delegate Function StringArrayDateRefTest(p0 As String(), p1 As DateTime, p2 As Int32, ByRef p3 As String(), ByRef p4 As String(), ByRef p5 As String()) As Boolean
    Private Delegate Function IntToStringD(p0 As Int32) As String
    Private Delegate Sub VoidAction()
    Private Delegate Function NativeStringIntStringTest(<MarshalAs(UnmanagedType.LPWStr)> p0 As String, p1 As Int32, <MarshalAs(UnmanagedType.LPWStr)> p2 As String) As Boolean
    Private Delegate Function IntIntToStringB(p0 As Int32, p1 As Int32) As String
    <UnmanagedFunctionPointer(System.Runtime.InteropServices.CallingConvention.Cdecl)> Private Delegate Sub NativeVoidActionB()
    Private Delegate Function NativeStringIntToHandleC(<MarshalAs(UnmanagedType.LPWStr)> p0 As String, p1 As Int32) As IntPtr
    Private Delegate Function StringIntToStringB(p0 As String, p1 As Int32) As String
    ''' <summary>
    ''' The most reused slot type: it fills slots 18 to 24 in both tables and slots 163 and 164 in
    ''' ManagedCallbacks.
    ''' </summary>
    Private Delegate Function BoolSupplierJ() As Boolean
    Private Delegate Function BoolTestB(p0 As Boolean) As Boolean
    Private Delegate Function StringSupplierJ() As String
    Private Delegate Function BoolTestC(p0 As Boolean) As Boolean
    Private Delegate Function BoolSupplierK() As Boolean
    ''' <summary>
    ''' Each member is a distinct power of two, so members combine with Or and are tested with And.
    ''' For example, SyncRating2Way Or SyncPlayCount2Way is 6, and 6 And SyncPlaylists2Way is 0, so
    ''' that option is off. None (0) is the empty set.
    ''' </summary>
    <System.Flags()> Private Enum SyncFlags
        None = 0
        SyncRemoveMissingFiles = 1
        SyncRating2Way = 2
        SyncPlayCount2Way = 4
        SyncConfirmRemoveFiles = 8
        SyncPlaylists2Way = 16
    End Enum

    Private Delegate Function BoolTestD(p0 As Boolean) As Boolean
    Private Delegate Function StringIntStringBoolTest(p0 As String, p1 As Int32, p2 As String, p3 As Boolean) As Boolean
    Private Delegate Function IntArrayIntTest(p0 As Int32(), p1 As Int32) As Boolean
    Private Delegate Function FloatArrayToInt(p0 As Single()) As Int32
    Private Delegate Function FontSupplier() As Drawing.Font
    Private Delegate Function StringBoolRefTest2(p0 As String, p1 As Boolean, ByRef p2 As String()) As Boolean
    Private Delegate Function StringTestC(p0 As String) As Boolean
    Private Delegate Function StringIntRefTest(p0 As String, p1 As Int32, ByRef p2 As String()) As Boolean
    Private Delegate Function StringIntArrayRefTest(p0 As String, p1 As Int32(), ByRef p2 As String()) As Boolean
    Private Delegate Function BoolSupplierL() As Boolean
    Private Delegate Function StringArrayTestB(p0 As String, p1 As String()) As Boolean
    Private Delegate Function IntToStringE(p0 As Int32) As String
    Private Delegate Function BoolSupplierM() As Boolean
    Private Delegate Function BoolTestE(p0 As Boolean) As Boolean
    ''' <summary>
    ''' The only delegate here declared Public, so it can appear in members visible outside this
    ''' class. It passes a ChangeKind with a String, where AqgAction passes only the ChangeKind.
    ''' </summary>
    Public Delegate Sub AqgStringEvent(p0 As ChangeKind, p1 As String)
    Private Delegate Function StringTestD(p0 As String) As Boolean
    Private Delegate Function StringRefTest(p0 As String, ByRef p1 As String()) As Boolean
    Private Delegate Function NativeHandleSupplierI() As IntPtr
    Private Delegate Function StringToStringB(p0 As String) As String
    Private Delegate Function RefArraysStringTest(ByRef p0 As String(), ByRef p1 As String) As Boolean
    Private Delegate Function StringIntToStringC(p0 As String, p1 As Int32) As String
    Private Delegate Function FloatSupplier() As Single
    ''' <summary>
    ''' Slot 1 of both tables is this Sub taking one address.
    ''' </summary>
    Private Delegate Sub NativeHandleAction(p0 As IntPtr)
    Private Delegate Function BoolSupplierN() As Boolean
    Private Delegate Function StringToStringC(p0 As String) As String
    Private Delegate Function ToolStripItemFactoryB(p0 As String, p1 As String, p2 As EventHandler) As System.Windows.Forms.ToolStripItem
    Private Delegate Function StringIntToStringD(p0 As String, p1 As Int32) As String
    <UnmanagedFunctionPointer(System.Runtime.InteropServices.CallingConvention.Cdecl)> Private Delegate Sub NativeStringBhrAction(<MarshalAs(UnmanagedType.LPWStr)> p0 As String, p1 As FileEvent)
    Private Delegate Function IntRefObjectTest(p0 As Int32, ByRef p1 As Object) As Boolean
    Private Delegate Function IntIntToStringC(p0 As Int32, p1 As Int32) As String
    Private Delegate Function IntToNativeHandleB(p0 As Int32) As IntPtr
    Private Delegate Function StringDoubleToString(p0 As String, p1 As Double) As String
    Private Delegate Sub NativeStringAction2(<MarshalAs(UnmanagedType.LPWStr)> p0 As String)
    Private Delegate Function StringIntArrayTest(p0 As String, p1 As Int32(), p2 As Int32) As Boolean
    ''' <summary>
    ''' Returns a PlayState and fills slot 17 of both tables.
    ''' </summary>
    Private Delegate Function BiiSupplier() As PlayState
End Class
