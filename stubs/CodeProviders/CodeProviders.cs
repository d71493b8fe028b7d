// Stand-in for the JScript .NET and J# CodeDom providers (Microsoft.JScript, Microsoft.VJSharp),
// which Mono lacks and no registry serves. Their generators write JScript .NET or J# source from
// the CodeDom graph that TableToNetClass.DoWork builds; what DoWork never calls is not supported.
namespace CodeProviders
{
	using System;
	using System.CodeDom;
	using System.CodeDom.Compiler;
	using System.IO;

	// The statements and expressions that both languages write alike, in C-like syntax. Each
	// language gives its own namespace, type, member and local declarations.
	public abstract class CLikeGenerator : ICodeGenerator
	{
		protected TextWriter Output;

		/// <summary>
		/// The options argument is ignored, so indentation is always tabs, unlike the real
		/// generators, which indent by the options' IndentString.
		/// </summary>
		public void GenerateCodeFromCompileUnit(CodeCompileUnit e, TextWriter w, CodeGeneratorOptions o)
		{
			Output = w;
			foreach(CodeNamespace ns in e.Namespaces)
			{
				WriteNamespace(ns);
			}
		}

		protected abstract void WriteNamespace(CodeNamespace ns);
		protected abstract void WriteProperty(CodeMemberProperty prop, string indent);
		protected abstract void WriteMethod(CodeMemberMethod method, string indent);
		protected abstract string Local(CodeTypeReference type, string name);

		void WriteField(CodeMemberField field, string indent)
		{
			Output.WriteLine(indent + Modifiers(field.Attributes) + " " + Local(field.Type, field.Name) + ";");
		}

		protected void WriteMembers(CodeTypeDeclaration type, string indent)
		{
			foreach(CodeTypeMember member in type.Members)
			{
				if(member is CodeMemberField)
				{
					WriteField((CodeMemberField)member, indent);
				}
				else if(member is CodeMemberProperty)
				{
					WriteProperty((CodeMemberProperty)member, indent);
				}
				else if(member is CodeMemberMethod)
				{
					WriteMethod((CodeMemberMethod)member, indent);
				}
				else
				{
					// Constructors, events, snippet members and nested types throw here, unlike
					// the real generators, which write them.
					throw new NotSupportedException(member.GetType().Name);
				}
			}
		}

		protected static string Modifiers(MemberAttributes attributes)
		{
			string access = (attributes & MemberAttributes.AccessMask) == MemberAttributes.Public ? "public" : "private";
			return (attributes & MemberAttributes.ScopeMask) == MemberAttributes.Static ? access + " static" : access;
		}

		protected static string TypeName(CodeTypeReference type)
		{
			switch(type.BaseType)
			{
				case "System.Int32": return "int";
				case "System.Boolean": return "boolean";
				case "System.Double": return "double";
				case "System.String": return "String";
				default: return type.BaseType;
			}
		}

		protected void WriteBlock(string header, CodeStatementCollection statements, string indent)
		{
			Output.WriteLine(indent + header + " {");
			foreach(CodeStatement statement in statements)
			{
				WriteStatement(statement, indent + "\t");
			}
			Output.WriteLine(indent + "}");
		}

		void WriteStatement(CodeStatement s, string indent)
		{
			if(s is CodeSnippetStatement)
			{
				Output.WriteLine(((CodeSnippetStatement)s).Value);
			}
			else if(s is CodeConditionStatement)
			{
				CodeConditionStatement c = (CodeConditionStatement)s;
				WriteBlock("if (" + Expression(c.Condition) + ")", c.TrueStatements, indent);
				if(c.FalseStatements.Count > 0)
				{
					WriteBlock("else", c.FalseStatements, indent);
				}
			}
			else if(s is CodeTryCatchFinallyStatement)
			{
				WriteBlock("try", ((CodeTryCatchFinallyStatement)s).TryStatements, indent);
				WriteBlock("finally", ((CodeTryCatchFinallyStatement)s).FinallyStatements, indent);
			}
			else
			{
				Output.WriteLine(indent + Statement(s) + ";");
			}
		}

		string Statement(CodeStatement s)
		{
			if(s is CodeAssignStatement)
			{
				CodeAssignStatement a = (CodeAssignStatement)s;
				return Expression(a.Left) + " = " + Expression(a.Right);
			}
			if(s is CodeVariableDeclarationStatement)
			{
				CodeVariableDeclarationStatement v = (CodeVariableDeclarationStatement)s;
				return Local(v.Type, v.Name) + (v.InitExpression == null ? "" : " = " + Expression(v.InitExpression));
			}
			if(s is CodeThrowExceptionStatement)
			{
				return "throw " + Expression(((CodeThrowExceptionStatement)s).ToThrow);
			}
			if(s is CodeMethodReturnStatement)
			{
				CodeExpression value = ((CodeMethodReturnStatement)s).Expression;
				return value == null ? "return" : "return " + Expression(value);
			}
			if(s is CodeExpressionStatement)
			{
				return Expression(((CodeExpressionStatement)s).Expression);
			}
			throw new NotSupportedException(s.GetType().Name);
		}

		string Expression(CodeExpression e)
		{
			if(e is CodeSnippetExpression)
			{
				return ((CodeSnippetExpression)e).Value;
			}
			if(e is CodeVariableReferenceExpression)
			{
				return ((CodeVariableReferenceExpression)e).VariableName;
			}
			if(e is CodeArgumentReferenceExpression)
			{
				return ((CodeArgumentReferenceExpression)e).ParameterName;
			}
			if(e is CodeThisReferenceExpression)
			{
				return "this";
			}
			if(e is CodeTypeReferenceExpression)
			{
				return TypeName(((CodeTypeReferenceExpression)e).Type);
			}
			if(e is CodeFieldReferenceExpression)
			{
				CodeFieldReferenceExpression f = (CodeFieldReferenceExpression)e;
				return Member(f.TargetObject, f.FieldName);
			}
			if(e is CodePrimitiveExpression && ((CodePrimitiveExpression)e).Value is string)
			{
				string text = (string)((CodePrimitiveExpression)e).Value;
				return "\"" + text.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"";
			}
			if(e is CodePrimitiveExpression && ((CodePrimitiveExpression)e).Value == null)
			{
				return "null";
			}
			if(e is CodeBinaryOperatorExpression)
			{
				CodeBinaryOperatorExpression b = (CodeBinaryOperatorExpression)e;
				return "(" + Expression(b.Left) + " " + Operator(b.Operator) + " " + Expression(b.Right) + ")";
			}
			if(e is CodeObjectCreateExpression)
			{
				CodeObjectCreateExpression n = (CodeObjectCreateExpression)e;
				return "new " + TypeName(n.CreateType) + Arguments(n.Parameters);
			}
			if(e is CodeMethodInvokeExpression)
			{
				CodeMethodInvokeExpression m = (CodeMethodInvokeExpression)e;
				return Member(m.Method.TargetObject, m.Method.MethodName) + Arguments(m.Parameters);
			}
			throw new NotSupportedException(e.GetType().Name);
		}

		static string Operator(CodeBinaryOperatorType type)
		{
			switch(type)
			{
				case CodeBinaryOperatorType.IdentityInequality: return "!=";
				case CodeBinaryOperatorType.BooleanAnd: return "&&";
				// Only these two operators are written; any other throws here, unlike the real
				// generators, which handle every CodeBinaryOperatorType.
				default: throw new NotSupportedException(type.ToString());
			}
		}

		string Member(CodeExpression target, string name)
		{
			return target == null ? name : Expression(target) + "." + name;
		}

		string Arguments(CodeExpressionCollection arguments)
		{
			string[] list = new string[arguments.Count];
			for(int i = 0; i < list.Length; i++)
			{
				list[i] = Expression(arguments[i]);
			}
			return "(" + string.Join(", ", list) + ")";
		}

		/// <summary>
		/// These members all throw here, unlike the real generators, which check identifiers,
		/// answer Supports and write single types, namespaces, statements and expressions.
		/// </summary>
		public string CreateEscapedIdentifier(string value) { throw new NotSupportedException(); }
		public string CreateValidIdentifier(string value) { throw new NotSupportedException(); }
		public void GenerateCodeFromExpression(CodeExpression e, TextWriter w, CodeGeneratorOptions o) { throw new NotSupportedException(); }
		public void GenerateCodeFromNamespace(CodeNamespace e, TextWriter w, CodeGeneratorOptions o) { throw new NotSupportedException(); }
		public void GenerateCodeFromStatement(CodeStatement e, TextWriter w, CodeGeneratorOptions o) { throw new NotSupportedException(); }
		public void GenerateCodeFromType(CodeTypeDeclaration e, TextWriter w, CodeGeneratorOptions o) { throw new NotSupportedException(); }
		public string GetTypeOutput(CodeTypeReference type) { throw new NotSupportedException(); }
		public bool IsValidIdentifier(string value) { throw new NotSupportedException(); }
		public bool Supports(GeneratorSupport supports) { throw new NotSupportedException(); }
		public void ValidateIdentifier(string value) { throw new NotSupportedException(); }
	}
}

namespace Microsoft.JScript
{
	using System.CodeDom;
	using System.CodeDom.Compiler;
	using CodeProviders;

	public class JScriptCodeProvider : CodeDomProvider
	{
		public override ICodeGenerator CreateGenerator() { return new JScriptGenerator(); }
		/// <summary>
		/// Throws here, unlike the real JScript provider, which returns a compiler for JScript
		/// .NET.
		/// </summary>
		public override ICodeCompiler CreateCompiler() { throw new System.NotSupportedException(); }
	}

	class JScriptGenerator : CLikeGenerator
	{
		protected override void WriteNamespace(CodeNamespace ns)
		{
			foreach(CodeNamespaceImport import in ns.Imports)
			{
				Output.WriteLine("import " + import.Namespace + ";");
			}
			Output.WriteLine("package " + ns.Name + " {");
			foreach(CodeTypeDeclaration type in ns.Types)
			{
				Output.WriteLine("\tpublic class " + type.Name + " {");
				WriteMembers(type, "\t\t");
				Output.WriteLine("\t}");
			}
			Output.WriteLine("}");
		}

		protected override void WriteProperty(CodeMemberProperty prop, string indent)
		{
			string type = TypeName(prop.Type);
			WriteBlock(Modifiers(prop.Attributes) + " function get " + prop.Name + "() : " + type, prop.GetStatements, indent);
			WriteBlock(Modifiers(prop.Attributes) + " function set " + prop.Name + "(value : " + type + ")", prop.SetStatements, indent);
		}

		protected override void WriteMethod(CodeMemberMethod method, string indent)
		{
			string returns = method.ReturnType.BaseType == "System.Void" ? "" : " : " + TypeName(method.ReturnType);
			WriteBlock(Modifiers(method.Attributes) + " function " + method.Name + "()" + returns, method.Statements, indent);
		}

		protected override string Local(CodeTypeReference type, string name)
		{
			return "var " + name + " : " + TypeName(type);
		}
	}
}

namespace Microsoft.VJSharp
{
	using System.CodeDom;
	using System.CodeDom.Compiler;
	using CodeProviders;

	public class VJSharpCodeProvider : CodeDomProvider
	{
		public override ICodeGenerator CreateGenerator() { return new VJSharpGenerator(); }
		/// <summary>
		/// Throws here, unlike the real J# provider, which returns a compiler for J#.
		/// </summary>
		public override ICodeCompiler CreateCompiler() { throw new System.NotSupportedException(); }
	}

	class VJSharpGenerator : CLikeGenerator
	{
		protected override void WriteNamespace(CodeNamespace ns)
		{
			Output.WriteLine("package " + ns.Name + ";");
			Output.WriteLine();
			foreach(CodeNamespaceImport import in ns.Imports)
			{
				Output.WriteLine("import " + import.Namespace + ".*;");
			}
			foreach(CodeTypeDeclaration type in ns.Types)
			{
				Output.WriteLine();
				Output.WriteLine("public class " + type.Name + " {");
				WriteMembers(type, "\t");
				Output.WriteLine("}");
			}
		}

		protected override void WriteProperty(CodeMemberProperty prop, string indent)
		{
			string type = TypeName(prop.Type);
			Output.WriteLine(indent + "/** @property */");
			WriteBlock(Modifiers(prop.Attributes) + " " + type + " get_" + prop.Name + "()", prop.GetStatements, indent);
			Output.WriteLine(indent + "/** @property */");
			WriteBlock(Modifiers(prop.Attributes) + " void set_" + prop.Name + "(" + type + " value)", prop.SetStatements, indent);
		}

		protected override void WriteMethod(CodeMemberMethod method, string indent)
		{
			string returns = method.ReturnType.BaseType == "System.Void" ? "void" : TypeName(method.ReturnType);
			WriteBlock(Modifiers(method.Attributes) + " " + returns + " " + method.Name + "()", method.Statements, indent);
		}

		protected override string Local(CodeTypeReference type, string name)
		{
			return TypeName(type) + " " + name;
		}
	}
}
