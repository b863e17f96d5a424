Namespace cyneLin.HAL
  ''' <summary>
  ''' Marks one queued command and its reply.
  ''' </summary>
  Friend Interface ITransaction
  End Interface
End Namespace
