Namespace Data.DbCore

	Friend Module DbExcelTypeExtensions

		''' <summary>
		''' Indexed by the numeric value of DbExcelType: 14 entries, with only positions 3 and 4
		''' true. The order must follow the enum declaration.
		''' </summary>
		Private ReadOnly PeriodSupport() As Boolean = {
			False, False, False,
			True, True,
			False, False, False, False, False,
			False, False, False, False
			}

		''' <summary>
		''' Gets a value indicating whether periods are supported for the given type.
		''' </summary>
		''' <param name="excelType">A <see cref="DbExcelType"/> to check.</param>
		''' <returns>A value of <see langword="True"/> if periods are supported; otherwise, <see langword="False"/>.</returns>
		Public Function IsPeriodSupported(excelType As DbExcelType) As Boolean
			' A value outside 0–13 throws IndexOutOfRangeException rather than returning False.
			Return PeriodSupport(excelType)
		End Function


	End Module

End Namespace
