namespace Soldalio.TableToDotNetClass.Tests
{
	using System;
	using System.CodeDom.Compiler;
	using System.Data;
	using System.Diagnostics;
	using System.IO;
	using System.Linq;
	using System.Net;
	using System.Net.Sockets;
	using System.Reflection;
	using Microsoft.CSharp;
	using Xunit;

	// Runs the SQL Server stand-in (stubs/sqlserver.py) with stubs/Shop.sql on a free port.
	public sealed class ShopServer : IDisposable
	{
		readonly Process server;
		public readonly string ConnectionString;

		public ShopServer()
		{
			string stubs = AppDomain.CurrentDomain.BaseDirectory;
			// Walks up one folder per pass from the test's base directory until the stubs folder
			// with the server script is found.
			while(!File.Exists(Path.Combine(stubs, "stubs/sqlserver.py")))
			{
				// The trailing slash must go first, or GetDirectoryName would only strip it:
				// "/repo/test/bin/" becomes "/repo/test/bin", then "/repo/test".
				stubs = Path.GetDirectoryName(stubs.TrimEnd('/'));
			}
			stubs = Path.Combine(stubs, "stubs");
			server = Process.Start(new ProcessStartInfo("python3", string.Format("\"{0}/sqlserver.py\" --port 0 \"{0}/Shop.sql\"", stubs)) { UseShellExecute = false, RedirectStandardOutput = true });
			// Blocks until the server prints its first line; the port is whatever follows that
			// line's last colon.
			string line = server.StandardOutput.ReadLine();
			ConnectionString = "Data Source=127.0.0.1," + line.Substring(line.LastIndexOf(':') + 1) + ";Initial Catalog=Shop;User ID=sa;Password=any";
		}

		public void Dispose()
		{
			server.Kill();
		}
	}

	public class TableToNetClassTests : IClassFixture<ShopServer>
	{
		// Product's columns: the property name, its index in each language's type names, and the SqlDbType of its parameter.
		static readonly string[] Columns = { "ProductIdentifier 0 Int", "Name 1 VarChar", "Description 1 VarChar", "Details 1 Text", "InStock 2 Bit", "Added 3 DateTime", "Updated 3 SmallDateTime", "Weight 4 Decimal", "Discount 4 Decimal", "Price 4 Money", "Code 5 UniqueIdentifier", "Maker 1 VarChar" };

		// Per language: the provider, extension, property pattern, the mapped type names and the static GetList.
		static readonly object[][] Languages =
		{
			new object[] { TableToNetClass.Provider.cs, ".cs", "public virtual {1} {0} {{", "int string bool System.DateTime double System.Guid", "public static System.Data.DataTable GetList()" },
			new object[] { TableToNetClass.Provider.vb, ".vb", "Public Overridable Property {0}() As {1}", "Integer String Boolean Date Double System.Guid", "Public Shared Function GetList() As System.Data.DataTable" },
			new object[] { TableToNetClass.Provider.js, ".jse", "public function get {0}() : {1} {{", "int String boolean System.DateTime double System.Guid", "public static function GetList() : System.Data.DataTable {" },
			new object[] { TableToNetClass.Provider.vjs, ".jsl", "public {1} get_{0}() {{", "int String boolean System.DateTime double System.Guid", "public static System.Data.DataTable GetList() {" },
		};

		readonly ShopServer shop;
		/// <summary>
		/// xUnit makes a new instance per test, so each test writes into its own random temporary
		/// folder.
		/// </summary>
		readonly string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

		public TableToNetClassTests(ShopServer shop)
		{
			this.shop = shop;
			Directory.CreateDirectory(folder);
		}

		[Fact]
		public void DoWorkWritesTheTableInEachLanguage()
		{
			foreach(object[] language in Languages)
			{
				// The path is given as Product.txt, but the class is written as Product plus the
				// language's extension, which the check after the loop relies on.
				new TableToNetClass().DoWork((TableToNetClass.Provider)language[0], Path.Combine(folder, "Product.txt"), "Product", shop.ConnectionString);
				// VB escapes the keyword Decimal as [Decimal].
				string code = File.ReadAllText(Path.Combine(folder, "Product" + language[1])).Replace("[Decimal]", "Decimal");
				string[] types = ((string)language[3]).Split(' ');

				foreach(string column in Columns)
				{
					string[] parts = column.Split(' ');
					Assert.Contains(string.Format((string)language[2], parts[0], types[int.Parse(parts[1])]), code);
					Assert.Contains(string.Format("ParamList.Add(\"@{0}\", System.Data.SqlDbType.{1})", parts[0], parts[2]), code);
				}
				// Only the varchar columns are trimmed, and only varchar(50) is length-checked.
				Assert.Equal(2, code.Split(new[] { "value = value.Trim()" }, StringSplitOptions.None).Length - 1);
				Assert.Equal(1, code.Split(new[] { "value.Length > " }, StringSplitOptions.None).Length - 1);
				Assert.Contains("value.Length > 50", code);
				Assert.Contains((string)language[4], code);
				Assert.Contains("\"ProductInsert\"", code);
			}
			Assert.False(File.Exists(Path.Combine(folder, "Product.txt")));
			// Only the JScript output declares locals in the "var name : Type" form checked here.
			Assert.Contains("var dt : DataTable = new DataTable();", File.ReadAllText(Path.Combine(folder, "Product.jse")));
			// The connection string, with its own semicolons, is the only text the VB class quotes.
			Assert.DoesNotContain(";", File.ReadAllText(Path.Combine(folder, "Product.vb")).Replace(shop.ConnectionString, ""));
		}

		// Writes the table's class in C# and compiles it.
		Type Compiled(string table)
		{
			new TableToNetClass().DoWork(TableToNetClass.Provider.cs, Path.Combine(folder, table), table, shop.ConnectionString);
			// The generated class uses DataTable and the SQL client types, so the compiler needs
			// these assemblies.
			CompilerParameters options = new CompilerParameters(new[] { "System.dll", "System.Data.dll", "System.Xml.dll" });
			CompilerResults built = new CSharpCodeProvider().CompileAssemblyFromFile(options, Path.Combine(folder, table + ".cs"));
			// Errors also holds warnings, so any warning fails the test too.
			Assert.Empty(built.Errors);
			// The generated class lives in the namespace Table.
			return built.CompiledAssembly.GetType("Table." + table);
		}

		[Fact]
		public void TheCSharpClassCompilesAndItsVarcharSetterTrimsAndChecksTheLength()
		{
			object product = Activator.CreateInstance(Compiled("Product"));
			PropertyInfo name = product.GetType().GetProperty("Name");
			name.SetValue(product, "  Lamp  ");
			Assert.Equal("Lamp", name.GetValue(product));
			// Reflection wraps the setter's exception in TargetInvocationException; 51 characters
			// is one past the 50-character limit.
			Exception tooLong = Assert.Throws<TargetInvocationException>(() => name.SetValue(product, new string('x', 51))).InnerException;
			Assert.Equal("The value for the field 'Name' must not exceed 50 characters in length.", tooLong.Message);
			PropertyInfo description = product.GetType().GetProperty("Description");
			// Description has no length check, so 5000 characters are accepted.
			description.SetValue(product, new string('x', 5000));

			// Null is kept as it is, with or without a length check.
			name.SetValue(product, null);
			description.SetValue(product, null);
			Assert.Null(name.GetValue(product));
			Assert.Null(description.GetValue(product));
		}

		[Fact]
		public void TheClassInsertsThroughUpdateAndListsThroughGetListOnItsDatabase()
		{
			Type customer = Compiled("Customer");
			object bob = Activator.CreateInstance(customer);
			customer.GetProperty("CustomerId").SetValue(bob, 2);
			customer.GetProperty("Name").SetValue(bob, "Bob");
			customer.GetProperty("Email").SetValue(bob, "bob@example.com");
			customer.GetMethod("Update").Invoke(bob, null);

			DataTable list = (DataTable)customer.GetMethod("GetList").Invoke(null, null);
			// Ada must already be in the Shop database, and GetList must return Ada before Bob,
			// because the comparison is ordered.
			Assert.Equal(new object[] { "Ada", "Bob" }, list.Rows.Cast<DataRow>().Select(row => row["Name"]));
		}

		[Fact]
		public void AnUnknownTableGivesOnlyTheMethodsAndADeadServerThrows()
		{
			// With no columns found, the class gets its methods but no private fields.
			new TableToNetClass().DoWork(TableToNetClass.Provider.cs, Path.Combine(folder, "Nothing"), "Nothing", shop.ConnectionString);
			string code = File.ReadAllText(Path.Combine(folder, "Nothing.cs"));
			Assert.Contains("public static System.Data.DataTable GetList()", code);
			Assert.DoesNotContain("private", code);

			// Binding to port 0 gets a free port from the system; once the listener stops, nothing
			// answers there and the connection fails.
			TcpListener free = new TcpListener(IPAddress.Loopback, 0);
			free.Start();
			int port = ((IPEndPoint)free.LocalEndpoint).Port;
			free.Stop();
			Assert.ThrowsAny<Exception>(() => new TableToNetClass().DoWork(TableToNetClass.Provider.cs, Path.Combine(folder, "Dead"), "Product", "Data Source=127.0.0.1," + port + ";User ID=sa;Password=any"));
			// A failed connection leaves no output file behind.
			Assert.False(File.Exists(Path.Combine(folder, "Dead.cs")));
		}

		[Fact]
		public void AColumnNamedLikeItsTableInAnyCaseBecomesIdentifier()
		{
			// The match ignores case, so "order" in table Order becomes "orderIdentifier", while
			// "OrderId" differs and is kept.
			Assert.Equal("orderIdentifier", new TableToNetClass().ClearSameName("Order", "order"));
			Assert.Equal("OrderId", new TableToNetClass().ClearSameName("Order", "OrderId"));
		}
	}
}
