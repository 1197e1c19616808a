' Sorts block reference data by layoutTab in ascending order and puts entries whose layoutTab is
' -1 after all the others.
Imports BrimeBex

Namespace BrefLayoutSorting
Friend Class BrefLayoutComparer
   Inherits Comparer(Of BrefData)

   Public Overrides Function Compare(ByVal x As BrefData, ByVal y As BrefData) As Integer
      If x.layoutTab = y.layoutTab Then
         Return 0
      Else
         ' The -1 checks must run before the numeric comparison, because otherwise -1 would sort
         ' first.
         If x.layoutTab = -1 Then Return 1
         If y.layoutTab = -1 Then Return -1
         If x.layoutTab < y.layoutTab Then
            Return -1
         Else
            Return 1
         End If
      End If

   End Function
 End Class
End Namespace
