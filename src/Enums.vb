''' <summary>
''' Defines byte-valued codes for commands and responses, device status, transaction status and
''' currency, with most members tagged by a J2.ByteReference byte, plus a message-direction enum
''' whose default value is NotSetYet.
''' </summary>
Public Enum enumMessageType
   NotSetYet
   Sent
   Received
End Enum 'enumMessageType

Public Enum enumCommandOrResponse As Byte
   ''' <summary>
   ''' Zero is the value of an unassigned field of this type, and it is the only member here without
   ''' an attribute byte.
   ''' </summary>
   NotYetSet = 0
   <J2.ByteReference(&H21)> Sync = &H21
   <J2.ByteReference(&H22)> StartTransaction = &H22
   <J2.ByteReference(&H26)> StartWithdrawal = &H26
   <J2.ByteReference(&H23)> CancelTransaction = &H23
   <J2.ByteReference(&H2C)> Status = &H2C
   <J2.ByteReference(&HF0)> OK = &HF0
   <J2.ByteReference(&HF2)> Unknown = &HF2
   <J2.ByteReference(&HF3)> WrongParameters = &HF3
   <J2.ByteReference(&HF4)> OutOfRange = &HF4
   <J2.ByteReference(&HF5)> CannotBeProcessed = &HF5
   <J2.ByteReference(&HF7)> ChecksumError = &HF7
End Enum 'enumCommandOrResponse

Public Enum enumDeviceStatus As Byte
   <J2.ByteReference(&H0)> NotApplicable = 0
   <J2.ByteReference(&HAA)> NoErrors = &HAA
   <J2.ByteReference(&HAB)> NotesMechanismError = &HAB
   <J2.ByteReference(&HAC)> CoinsMechanismError = &HAC
End Enum 'enumDeviceStatus

Public Enum enumTransactionStatus As Byte
   <J2.ByteReference(&H0)> NotApplicable = 0
   <J2.ByteReference(&H50)> Open = &H50
   <J2.ByteReference(&H51)> Closed = &H51
End Enum 'enumTransactionStatus

Public Enum enumCurrency As Byte
   ''' <summary>
   ''' The underlying value 0 differs from the attribute byte, so converting this member to Byte
   ''' gives 0, not &amp;H3A.
   ''' </summary>
   <J2.ByteReference(&H3A)> EUR = 0
End Enum 'enumCurrency
