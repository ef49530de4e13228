Option Strict On
Public Enum MemTypes
    ''' <summary>
    ''' These four all equal 1000, so at run time they are one value. Select Case, equality and
    ''' ToString cannot tell them apart.
    ''' </summary>
    Input_N = 1000

    Output_N = 1000

    Internal_relay_N = 1000

    Shift_register_N = 1000

   ' Timer preset
   Timer_preset_N = 0

   ' Counter preset
   Counter_preset_N = 1

   ' Timer current
   Timer_current_N = 2

   ' Counter current
   Counter_current_N = 3

   ' Data Register
   Data_register = 4

   ''' <summary>
   ''' Values 9 to 12 are unused, and Err_code follows Shift_register_1 at 13.
   ''' </summary>
   Input_1 = 5

   Output_1 = 6

   Internal_relay_1 = 7

   Shift_register_1 = 8

   ' Error Code
   Err_code = 13

   ' Link Format and Sequence
   Link_format_seq = 14

   ' Scan Time
   Scantime = 15

   ' PLC System and Version
   Plc_sys_ver = 16

   ' Ascii Program
   Ascii_program = 17

   ' Timer and counter preset
   Timer_counter_preset = 18

   ' PLC Status
   Plc_status = 19

   ' Program Protection
   Program_protection = 20

   ' Calendar Clock
   Calendar_clock = 21

   ' System reset
   System_reset = 22

   ' Timer Info
   Timer_info = 23

   ' Counter Info
   Counter_info = 24

   ' Timer preset change status
   Timer_preset_change_status = 25

   ' Counter preset change status
   Counter_preset_change_status = 26

   ' Timer timeout status
   Timer_timeout_status = 27

   ' Counter countout status
   Counter_countout_status = 28

   ' Binary Program
   Binary_program = 29
End Enum
