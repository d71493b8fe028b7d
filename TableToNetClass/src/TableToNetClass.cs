/*
 * Generates the source of a data class for one SQL Server table in Visual Basic, C#, JScript or
 * J#, from the table's column metadata. DoWork picks a CodeDom provider and file extension, then
 * reads the columns from the system tables into Columns. For each column it builds a private
 * backing field and a public property, then adds Update, Insert and a static GetList, and writes
 * the compile unit to the file. Columns and ConnectionString are instance state that DoWork sets
 * before calling CreateInsertMethod and CreateGetListMethod, which read them. FromSqlType and
 * GetSqlTbType turn SQL type names into .NET types and SqlDbType values.
 */
namespace Soldalio.TableToDotNetClass
{
	using System;
	using System.Collections;
	using System.CodeDom;
	using System.CodeDom.Compiler;
	using System.Data;
	using System.Data.SqlClient;
	using System.IO;
	using Microsoft.CSharp;
	using Microsoft.JScript;
	using Microsoft.VisualBasic;
	using Microsoft.VJSharp;

	public class TableToNetClass
	{
		/// <summary>
		/// Filled by the metadata query, one row per table column, with the columns name, typename,
		/// prec, scale, isnullable, colid and text.
		/// </summary>
		public DataTable Columns = new DataTable();
		// The generated Insert and GetList connect with the connection string the class was made from.
		string ConnectionString;

		/// <summary>
		/// Selects the target language of the generated file. In DoWork any value other than vb, cs
		/// or js, including an undefined cast value, falls through to J#.
		/// </summary>
		public enum Provider
		{
			vb,
			cs,
			js,
			vjs
		}

		/// <summary>
		/// Builds and writes the class in a fixed order: choose the provider, read the column
		/// metadata, build the members, then generate the file. An exception from opening the
		/// connection or from Fill leaves the method before the file is touched.
		/// </summary>
		public void DoWork(TableToNetClass.Provider provider, string FileName , string TableName, string InConnection)
		{
			CodeDomProvider Provider = null;
			if(provider == TableToNetClass.Provider.vb)
			{
				Provider = new VBCodeProvider();
			
				// An existing extension is replaced and a missing one is appended. For example,
				// "Customer.txt" and "Customer" both become "Customer.vb".
				if(Path.HasExtension(FileName))
				{
					FileName = Path.ChangeExtension(FileName, ".vb");
				}
				else
				{
					FileName = FileName + ".vb";
				}
			}
			else if(provider == TableToNetClass.Provider.cs)
			{
				Provider = new CSharpCodeProvider();

				if(Path.HasExtension(FileName))
				{
					FileName = Path.ChangeExtension(FileName, ".cs");
				}
				else
				{
					FileName = FileName + ".cs";
				}
			}
			else if(provider == TableToNetClass.Provider.js)
			{
				Provider = new JScriptCodeProvider();

				if(Path.HasExtension(FileName))
				{
					FileName = Path.ChangeExtension(FileName, ".jse");
				}
				else
				{
					FileName = FileName + ".jse";
				}
			}
			else
			{
				// Reached for vjs and for every other value not matched above.
				Provider = new VJSharpCodeProvider();

				if(Path.HasExtension(FileName))
				{
					FileName = Path.ChangeExtension(FileName, ".jsl");
				}
				else
				{
					FileName = FileName + ".jsl";
				}
			}
			
			// The generator is only used at the end, to turn the finished compile unit into text.
			ICodeGenerator generator = Provider.CreateGenerator();

			CodeCompileUnit code = new CodeCompileUnit();
			
			// Every generated class goes into the namespace "Table".
			CodeNamespace nameSpace = new CodeNamespace("Table");

			// These imports let the generated code name DataTable and CommandType without
			// qualification, as the GetList snippet and the CommandType references do.
			CodeNamespaceImport systemImport = new CodeNamespaceImport("System");
			CodeNamespaceImport systemIOImport = new CodeNamespaceImport("System.IO");
			CodeNamespaceImport systemDataImport = new CodeNamespaceImport("System.Data");
			CodeNamespaceImport systemDataSqlClientImport = new CodeNamespaceImport("System.Data.SqlClient");
			CodeNamespaceImport[] imports = new CodeNamespaceImport[4] {systemImport, systemIOImport, systemDataImport, systemDataSqlClientImport};
			nameSpace.Imports.AddRange(imports);

			// Stored on the instance so that the Insert and GetList builders can embed it as a
			// string literal.
			ConnectionString = InConnection;
			SqlConnection Connection = new SqlConnection(InConnection);

			SqlCommand Command = Connection.CreateCommand();

			StringWriter Sql = new StringWriter();

			// object_id resolves the table name. A name that matches no object gives null, no rows
			// match, and the class is generated with no properties. The left join keeps columns
			// that have no syscomments row, with text left null.
			Sql.Write(@"
				select 
					sc.name,
					st.name as typename,
					sc.prec,
					sc.scale,
					sc.isnullable,
					sc.colid,
					scom.text
				from syscolumns as sc
				inner join systypes as st on st.xusertype = sc.xusertype
				left outer join syscomments as scom on scom.colid = sc.colid and scom.id = sc.id
				where sc.id = object_id(@TableName)

			");

			Command.CommandText = Sql.ToString();
			// The table name is passed as a parameter rather than written into the SQL text.
			Command.Parameters.AddWithValue("@TableName", TableName);
			Sql.Close();
			
			try
			{
				// The finally block closes and disposes the connection whether or not Fill
				// succeeds.
				Connection.Open();
				SqlDataAdapter da = new SqlDataAdapter(Command);
				// Columns is kept on the instance because CreateInsertMethod reads it again. It must
				// therefore be filled before the methods are built.
				da.Fill(Columns);
			}
			finally
			{
				Connection.Close();
				Connection.Dispose();
			}
			
			// The generated class takes the table name exactly as it was passed in.
			CodeTypeDeclaration typeDecl = new CodeTypeDeclaration(TableName);
			typeDecl.IsClass = true;

			foreach(DataRow Column in Columns.Rows)
			{
				// For example, table "Order" with a column "order" yields the property
				// "orderIdentifier" and the field "_orderIdentifier".
				string FieldName = ClearSameName(TableName, Column["name"].ToString());
				string _FieldName = "_" + FieldName;
				
				string FieldType = Column["typename"].ToString();
				CodeTypeReference typeRef = FromSqlType(FieldType);

				// A null precision or scale becomes -1, which CreateSetCodeStatment treats as "no
				// length limit".
				int Precision = !System.Convert.IsDBNull(Column["prec"]) ? System.Convert.ToInt32(Column["prec"]) : -1;
				int Scale = !System.Convert.IsDBNull(Column["scale"]) ? System.Convert.ToInt32(Column["scale"]) : -1;

				CodeMemberField FieldDeclaration = new CodeMemberField();
				FieldDeclaration.Name = _FieldName;
				FieldDeclaration.Type = typeRef;			
				FieldDeclaration.Attributes = MemberAttributes.Private;

				typeDecl.Members.Add(FieldDeclaration);

				CodeMemberProperty Prop = new CodeMemberProperty();
				Prop.Name = FieldName;
				Prop.Type = typeRef;
				Prop.Attributes = MemberAttributes.Public;
				Prop.HasGet = true;
				Prop.HasSet = true;


				// The comparison ignores case, so "VARCHAR" also gets trimming. Columns of type
				// text are not trimmed.
				if(FieldType.ToLower() == @"varchar")
				{
					CodeAssignStatement TrimStatement = new CodeAssignStatement();
					TrimStatement.Left = new CodeVariableReferenceExpression("value");
					// A variable reference is written out verbatim as a name, so this emits "value
					// = value.Trim()" in every target language. It is added before the set
					// statement, so the length check sees the trimmed value.
					TrimStatement.Right = new CodeVariableReferenceExpression("value.Trim()");

					// A null value is not trimmed.
					Prop.SetStatements.Add(new CodeConditionStatement(ValueIsNotNull(), TrimStatement));
				}
				// The setter ends with this statement, after any trim. The getter only returns the
				// backing field.
				CodeStatement SetStatment = CreateSetCodeStatment(FieldName, FieldType, Precision, Scale);
				CodeStatement GetStatment = CreateGetCodeStatment(FieldName, FieldType, Precision, Scale);

				Prop.SetStatements.Add(SetStatment);
				Prop.GetStatements.Add(GetStatment);
				typeDecl.Members.Add(Prop);	
			}


			// These are added after all field and property pairs, so they follow them in the
			// generated class.
			typeDecl.Members.Add(CreateUpdateMethod());
			typeDecl.Members.Add(CreateInsertMethod(TableName));
			typeDecl.Members.Add(CreateGetListMethod(TableName, provider));
			

			nameSpace.Types.Add(typeDecl);
			code.Namespaces.Add(nameSpace);

			// Any existing file of the final name, after the extension change, is replaced.
			if(File.Exists(FileName))
			{
				File.Delete(FileName);
			}

			StreamWriter st = new StreamWriter(FileName);
			// Default generator options are used for indentation and bracing.
			generator.GenerateCodeFromCompileUnit(code, st, new CodeGeneratorOptions());
			st.Flush();
			st.Close();	
		}

		/// <summary>
		/// The comparison ignores case. A column whose name differs from the table name is returned
		/// unchanged.
		/// </summary>
		public string ClearSameName(string TableName, string FieldName)
		{
			if(TableName.ToLower() == FieldName.ToLower())
			{
				return FieldName + "Identifier";
			}
			else
			{
				return FieldName;
			}
		}

		/// <summary>
		/// The generated Update contains only an unqualified call to Insert on the same instance,
		/// so it runs the same stored procedure.
		/// </summary>
		public CodeMemberMethod CreateUpdateMethod()
		{
			CodeMemberMethod method = new CodeMemberMethod();
			method.Name = "Update";
			method.Attributes = MemberAttributes.Public;

			CodeExpressionStatement UpdateStatment = new CodeExpressionStatement(new CodeMethodInvokeExpression(null, "Insert"));
			method.Statements.Add(UpdateStatment);

			return method;
		}

		/// <summary>
		/// Generates a method that runs the stored procedure named from the class name plus
		/// "Insert" (table "Customer" gives "CustomerInsert"). It first declares every parameter,
		/// then assigns all their values, then opens the connection and executes the procedure.
		/// </summary>
		public CodeMemberMethod CreateInsertMethod(string ClassName)
		{
			CodeMemberMethod method = new CodeMemberMethod();
			method.Attributes = MemberAttributes.Public;
			
			method.Name = "Insert";

			CodeVariableDeclarationStatement ConnectionDeclaration = new CodeVariableDeclarationStatement(typeof(SqlConnection), "Connection", new CodeObjectCreateExpression(typeof(SqlConnection), new CodePrimitiveExpression(ConnectionString)));
			method.Statements.Add(ConnectionDeclaration);

			CodeVariableDeclarationStatement CommandDeclaration = new CodeVariableDeclarationStatement(typeof(SqlCommand), "Command", new CodeObjectCreateExpression(typeof(SqlCommand), new CodePrimitiveExpression(ClassName + "Insert"), new CodeVariableReferenceExpression("Connection")));
			method.Statements.Add(CommandDeclaration);

			CodeAssignStatement AssignCommandType = new CodeAssignStatement(new CodeFieldReferenceExpression(new CodeVariableReferenceExpression("Command"), "CommandType"), new CodeFieldReferenceExpression(new CodeTypeReferenceExpression("CommandType"), "StoredProcedure"));
			method.Statements.Add(AssignCommandType);

			CodeVariableDeclarationStatement ParamListDeclaration = new CodeVariableDeclarationStatement(typeof(SqlParameterCollection), "ParamList", new CodeFieldReferenceExpression(new CodeVariableReferenceExpression("Command"), "Parameters"));
			method.Statements.Add(ParamListDeclaration);

			// The value assignments are gathered here and added after the loop, so every parameter
			// declaration comes before any assignment.
			ArrayList ParamsList = new ArrayList();

			foreach(DataRow Column in this.Columns.Rows)
			{
				// Parameter names use the renamed field name, so the procedure's parameters must
				// be named to match, for example @orderIdentifier for a column "order" in table
				// "Order".
				string FieldName = ClearSameName(ClassName, Column["name"].ToString());
				string FieldType = Column["typename"].ToString();				
				SqlDbType tbType = GetSqlTbType(FieldType);

				// The local variable is named from the raw column name, for example
				// "orderSqlParameter", even when the property was renamed.
				string varName = Column["name"].ToString() + "SqlParameter";

				// ParamList.Add(name, SqlDbType) returns the new SqlParameter, which becomes the
				// value of this local.
				CodeVariableDeclarationStatement ParameterDeclaration = new CodeVariableDeclarationStatement(typeof(SqlParameter), varName, new CodeMethodInvokeExpression(new CodeMethodReferenceExpression(new CodeVariableReferenceExpression("ParamList"), "Add"), new CodePrimitiveExpression("@" + FieldName), new CodeFieldReferenceExpression(new CodeTypeReferenceExpression(typeof(SqlDbType)), tbType.ToString())));
				method.Statements.Add(ParameterDeclaration);

				// The value is read through the generated property (this.Name), not through the
				// backing field.
				CodeAssignStatement ValueAssignment = new CodeAssignStatement(new CodeFieldReferenceExpression(new CodeVariableReferenceExpression(varName), "Value"), new CodeFieldReferenceExpression(new CodeThisReferenceExpression(), FieldName));
				ParamsList.Add(ValueAssignment);
			}

			method.Statements.AddRange((CodeStatement[])ParamsList.ToArray(typeof(CodeStatement)));			

			// Open is placed inside the try block, so a failed Open still reaches Close and
			// Dispose.
			CodeMethodReferenceExpression con_Open = new CodeMethodReferenceExpression(new CodeVariableReferenceExpression("Connection"), "Open");
			CodeExpressionStatement con_open = new CodeExpressionStatement(new CodeMethodInvokeExpression(con_Open));
			// The connection is closed and disposed even when the procedure fails.
			CodeTryCatchFinallyStatement con_try = new CodeTryCatchFinallyStatement();
			method.Statements.Add(con_try);
			con_try.TryStatements.Add(con_open);


			CodeMethodReferenceExpression cmd_Execute = new CodeMethodReferenceExpression(new CodeVariableReferenceExpression("Command"), "ExecuteNonQuery");
			CodeExpressionStatement cmd_execute = new CodeExpressionStatement(new CodeMethodInvokeExpression(cmd_Execute));
			con_try.TryStatements.Add(cmd_execute);

			CodeMethodReferenceExpression con_Close = new CodeMethodReferenceExpression(new CodeVariableReferenceExpression("Connection"), "Close");
			CodeExpressionStatement con_close = new CodeExpressionStatement(new CodeMethodInvokeExpression(con_Close));
			con_try.FinallyStatements.Add(con_close);

			CodeMethodReferenceExpression con_Dispose = new CodeMethodReferenceExpression(new CodeVariableReferenceExpression("Connection"), "Dispose");
			CodeExpressionStatement con_dispose = new CodeExpressionStatement(new CodeMethodInvokeExpression(con_Dispose));
			con_try.FinallyStatements.Add(con_dispose);


			return method;
		}

		/// <summary>
		/// Generates a static method that runs the procedure named from the class name plus
		/// "Select" and returns the rows as a DataTable. Being static, it uses only the connection
		/// string literal, not instance data.
		/// </summary>
		public CodeMemberMethod CreateGetListMethod(string ClassName, Provider provider)
		{
			CodeMemberMethod method = new CodeMemberMethod();
			CodeTypeReference RetTypeRef = new CodeTypeReference(typeof(DataTable));
			method.Attributes = MemberAttributes.Public | MemberAttributes.Static;
			method.Name = "GetList";
			method.ReturnType = RetTypeRef;


			CodeVariableDeclarationStatement ConnectionDeclaration = new CodeVariableDeclarationStatement(typeof(SqlConnection), "Connection", new CodeObjectCreateExpression(typeof(SqlConnection), new CodePrimitiveExpression(ConnectionString)));
			method.Statements.Add(ConnectionDeclaration);

			CodeVariableDeclarationStatement CommandDeclaration = new CodeVariableDeclarationStatement(typeof(SqlCommand), "Command", new CodeObjectCreateExpression(typeof(SqlCommand), new CodePrimitiveExpression(ClassName + "Select"), new CodeVariableReferenceExpression("Connection")));
			method.Statements.Add(CommandDeclaration);


			CodeAssignStatement AssignCommandType = new CodeAssignStatement(new CodeFieldReferenceExpression(new CodeVariableReferenceExpression("Command"), "CommandType"), new CodeFieldReferenceExpression(new CodeTypeReferenceExpression("CommandType"), "StoredProcedure"));
			method.Statements.Add(AssignCommandType);

			// The adapter is created without a command. The snippet below assigns SelectCommand
			// before calling Fill.
			CodeVariableDeclarationStatement AdapterDeclaration = new CodeVariableDeclarationStatement(typeof(SqlDataAdapter), "da", new CodeObjectCreateExpression(typeof(SqlDataAdapter)));
			method.Statements.Add(AdapterDeclaration);

			CodeSnippetStatement Snippet = new CodeSnippetStatement();

			// Snippets are emitted verbatim and are not translated by the provider. VB needs its
			// own syntax without semicolons, while C#, JScript and J# share the C-style form, JScript
			// declaring dt in its own way.
			if(provider != Provider.vb)
			{
				Snippet.Value = Environment.NewLine +
					"da.SelectCommand = Command;" + Environment.NewLine +
					(provider == Provider.js ? "var dt : DataTable = new DataTable();" : "DataTable dt=new DataTable();") + Environment.NewLine +
					"da.Fill(dt);" + Environment.NewLine +
					"Command.Connection.Close();" + Environment.NewLine +
					"Command.Connection.Dispose();" + Environment.NewLine +
					"Command.Dispose();" + Environment.NewLine +
					"return dt;";
			}
			else
			{
				Snippet.Value = Environment.NewLine +
					"da.SelectCommand = Command" + Environment.NewLine +
					"Dim dt as new DataTable()" + Environment.NewLine +
					"da.Fill(dt)" + Environment.NewLine +
					"Command.Connection.Close()" + Environment.NewLine +
					"Command.Connection.Dispose()" + Environment.NewLine +
					"Command.Dispose()" + Environment.NewLine +
					"return dt";
			}
            
			// The snippet is the rest of the method body, including its return statement.
			method.Statements.Add(Snippet);

			return method;
		}


	
		/// <summary>
		/// Matches type names exactly and with case, unlike FromSqlType, which lowercases its
		/// input. Any unlisted name, such as nvarchar or bigint, falls back to VarChar.
		/// </summary>
		public SqlDbType GetSqlTbType(string FieldType)
		{
			SqlDbType tbType = SqlDbType.VarChar;
			
			if(FieldType == "bit")
			{
				tbType = SqlDbType.Bit;
			}
			else if(FieldType == @"varchar")
			{
				tbType = SqlDbType.VarChar;
			}
			else if(FieldType == @"datetime")
			{
				tbType = SqlDbType.DateTime;
			}
			else if(FieldType == @"smalldatetime")
			{
				tbType = SqlDbType.SmallDateTime;
			}
			else if(FieldType == @"text")
			{
				tbType = SqlDbType.Text;
			}
			else if(FieldType == @"int")
			{
				tbType = SqlDbType.Int;
			}
			else if(FieldType == @"numeric")
			{
				tbType = SqlDbType.Decimal;
			}
			else if(FieldType == @"decimal")
			{
				tbType = SqlDbType.Decimal;
			}
			else if(FieldType == @"money")
			{
				tbType = SqlDbType.Money;
			}
			else if(FieldType == @"uniqueidentifier")
			{
				tbType = SqlDbType.UniqueIdentifier;
			}

			return tbType;
		}

		/// <summary>
		/// CodeArgumentReferenceExpression is emitted as a bare name, so the getter becomes "return
		/// _Name".
		/// </summary>
		public CodeStatement CreateGetCodeStatment(string FieldName, string FieldType, int Precision, int Scale)
		{
			CodeMethodReturnStatement retStatement = new CodeMethodReturnStatement();
			retStatement.Expression = new CodeArgumentReferenceExpression("_" + FieldName);

			return retStatement;
		}

		/// <summary>
		/// Gives a plain "_Field = value" for every column except varchar with a known precision.
		/// In that case a non-null value longer than the precision throws an Exception, and
		/// anything else is assigned. With precision 50, a 51-character value throws, while null or
		/// a 50-character value is stored.
		/// </summary>
		public CodeStatement CreateSetCodeStatment(string FieldName, string FieldType, int Precision, int Scale)
		{
			// Lowercased so the varchar test does not depend on the case of the type name.
			FieldType = FieldType.ToLower();

			CodeAssignStatement ass = new CodeAssignStatement();
			ass.Left = new CodeVariableReferenceExpression("_" + FieldName);
			ass.Right = new CodeVariableReferenceExpression("value");

			CodeStatement assign = ass;
						
			if(FieldType == @"varchar" && Precision > -1)
			{
				CodeConditionStatement condition = new CodeConditionStatement();

				StringWriter Sql_CS = new StringWriter();

				// For example, a precision of 50 yields the snippet "value.Length > 50".
				Sql_CS.Write("value.Length > {0}", Precision);

				// The null test comes first in the condition, before the length test.
				condition.Condition = new CodeBinaryOperatorExpression(ValueIsNotNull(), CodeBinaryOperatorType.BooleanAnd, new CodeSnippetExpression(Sql_CS.ToString()));

				Sql_CS.Close();

				// The false branch also receives null values, so a null is stored without a length
				// check.
				condition.FalseStatements.Add(ass);

				StringWriter Sql_ErrMsg = new StringWriter();

				Sql_ErrMsg.Write("The value for the field '{0}' must not exceed {1} characters in length.", FieldName, Precision);

				CodeThrowExceptionStatement exception = new CodeThrowExceptionStatement(new CodeObjectCreateExpression(new CodeTypeReference(typeof(Exception)), new CodePrimitiveExpression(Sql_ErrMsg.ToString())));

				Sql_ErrMsg.Close();

				condition.TrueStatements.Add(exception);
				
				assign = condition;
			}

			return assign;
		}

		// "value != null" in the generated setter, in every target language.
		static CodeExpression ValueIsNotNull()
		{
			return new CodeBinaryOperatorExpression(new CodeVariableReferenceExpression("value"), CodeBinaryOperatorType.IdentityInequality, new CodePrimitiveExpression(null));
		}

		/// <summary>
		/// Lowercases the type name and defaults to string for any unlisted type. The column's
		/// isnullable flag is not consulted, so an int column yields int whether or not it allows
		/// nulls.
		/// </summary>
		public CodeTypeReference FromSqlType(string Data)
		{
			Data = Data.ToLower();
			Type InferredType = typeof(string);

			if(Data == @"bit")
			{
				InferredType = typeof(bool);
			}
			else if(Data == @"varchar")
			{
				InferredType = typeof(string);
			}
			else if(Data == @"datetime")
			{
				InferredType = typeof(DateTime);
			}
			else if(Data == @"smalldatetime")
			{
				InferredType = typeof(DateTime);
			}
			else if(Data == @"text")
			{
				InferredType = typeof(string);
			}
			else if(Data == @"int")
			{
				InferredType = typeof(int);
			}
			else if(Data == @"numeric")
			{
				// numeric, decimal and money all become double, while GetSqlTbType sends numeric
				// and decimal as Decimal and money as Money.
				InferredType = typeof(double);
			}
			else if(Data == @"decimal")
			{
				InferredType = typeof(double);
			}
			else if(Data == @"money")
			{
				InferredType = typeof(double);
			}
			else if(Data == @"uniqueidentifier")
			{
				InferredType = typeof(Guid);
			}

			return new CodeTypeReference(InferredType);
		}
	}
}
