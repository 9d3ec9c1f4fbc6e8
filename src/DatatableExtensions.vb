Imports System.Reflection

Module DatatableExtensions
	''' <summary>
	''' Để convert từ DataTable qua object 
	''' </summary>
	''' <typeparam name="T">Một class</typeparam>
	''' <param name="dtData">Dữ liệu đầu vào </param>
	<System.Runtime.CompilerServices.Extension()> _
	Public Function ToObjectList(Of T)(dtData As DataTable) As List(Of T)
		' A null table throws, but a table with no rows returns an empty list.
		If dtData Is Nothing Then
			Throw New ArgumentNullException("dtData")
		End If
		'Create a list of objects to store the passed in object
		Dim lstObjects As New List(Of T)()
		'Loop through the DataTable
		For Each row As DataRow In dtData.Rows
			'Create an instance of an object
			Dim item As T = ObjectMapper(Of T)(row)
			'Add the object to the list
			lstObjects.Add(item)
		Next
		Return lstObjects
	End Function

	''' <summary>
	''' Hàm thực hiện việc map dữ liệu một row của table vào object
	''' </summary>
	''' <typeparam name="T">Một Class</typeparam>
	''' <param name="row">Một dòng dữ liệu cần convert</param>
	Private Function ObjectMapper(Of T)(row As DataRow) As T
		'Create an instance of an object
		Dim item As T = Activator.CreateInstance(Of T)()
		'Create a list of properties based off of generic typed object
		Dim pi As New Dictionary(Of [String], PropertyInfo)()
		' The lookup is case-sensitive, so a column matches a property only when the names are
		' spelled identically. Columns without a property are skipped, and properties without a
		' column keep their constructor values.
		For Each p As PropertyInfo In item.[GetType]().GetProperties()
			pi.Add(p.Name, p)
		Next
		'Loop through all the columns in the row
		For Each col As DataColumn In row.Table.Columns
			Dim columnName As String = col.ColumnName
			'Check if property exists in the list of properties from the object
			If pi.ContainsKey(columnName) Then
				' Xử lý để set IsDBNull
				' Ko bị lỗi DataNull
				Dim prop As PropertyInfo = pi(columnName)
				If IsDBNull(row(col.ColumnName)) Then
					' Xét từng datatype sẽ cho giá trị khởi tạo
					' Nếu là number hoặc boolean thì cho giá trị mặc định
					' Phục vụ cho các trường Number và boolean đối với dữ liệu 
					' của code cũ
					Dim typeStr As String = "System.String"
					Dim isNullable As Boolean = False
					' For a nullable property, the underlying type picks the default. A Nothing in
					' a Decimal? column becomes 0, not Nothing.
					If Nullable.GetUnderlyingType(prop.PropertyType) Is Nothing Then
						typeStr = prop.PropertyType.UnderlyingSystemType.ToString()
					Else
						typeStr = Nullable.GetUnderlyingType(prop.PropertyType).ToString()
					End If
					Select Case typeStr
						Case "System.String" ' Nếu là kiểu string thì cho giá trị mặc định là "" để tránh bị lỗi null
							prop.SetValue(item, "", Nothing)
						Case "System.Int16"
							prop.SetValue(item, CShort(0), Nothing)
						Case "System.Int32"
							prop.SetValue(item, 0, Nothing)
						Case "System.Int64"
							prop.SetValue(item, 0L, Nothing)
						Case "System.Double"
							prop.SetValue(item, 0.0R, Nothing)
						Case "System.Decimal" ' Nếu là kiểu số thì cho giá trị mặc định là 0
							prop.SetValue(item, 0D, Nothing)
						Case "System.Boolean" ' Nếu là kiểu Boolean thì cho giá trị mặc định là False
							prop.SetValue(item, False, Nothing)
						Case "System.DateTime" ' Nếu là kiểu ngày thì cho giá trị mặc định là 01/01/1753
							prop.SetValue(item, New DateTime(1753, 1, 1), Nothing)
						Case "System.Guid"
					End Select
				Else
					Dim value As Object = row(col.ColumnName)
					If prop.PropertyType Is col.DataType Then
						prop.SetValue(item, value, Nothing)
					Else
						' Guid is not IConvertible, so Convert.ChangeType would throw here.
						' ToString gives the text form instead.
						If prop.PropertyType Is System.Type.GetType("System.String") AndAlso col.DataType Is System.Type.GetType("System.Guid") Then
							prop.SetValue(item, value.ToString(), Nothing)
						Else
							' Convert.ChangeType cannot target Nullable(Of T), so the value is
							' converted to the underlying type first. A value that does not fit
							' throws, such as an Int64 too large for Int32.
							If Nullable.GetUnderlyingType(prop.PropertyType) Is Nothing Then
								value = Convert.ChangeType(value, prop.PropertyType)
							Else
								value = Convert.ChangeType(value, Nullable.GetUnderlyingType(prop.PropertyType))
							End If
							prop.SetValue(item, value, Nothing)
						End If
					End If
				End If

			End If
		Next
		Return item
	End Function


End Module
