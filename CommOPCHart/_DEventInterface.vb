' Declares the IDispatch event interface through which COM clients receive TheEvent messages.
Imports System
Imports System.Runtime.InteropServices

<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
<Guid("D6BF881E-8548-4140-8569-583960F231DB")>
Public Interface _DEventInterface
<DispId(1)>Sub TheEvent(ByVal msg As String)
End Interface
