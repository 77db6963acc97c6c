''' <summary>
''' The legacy board rejects TYPE as an unknown command and otherwise speaks the command set of
''' the 211 board.
''' </summary>
Public Class Cl_prot_USB_IO_legacy
    Inherits Cl_prot_USB_IO_211

    Public Sub New(ByRef i_my_base As Cl_IO_ctrl, ByRef i_io_ctrl_data As ClIoCtrlData)
        MyBase.New(i_my_base, i_io_ctrl_data)
    End Sub
End Class
