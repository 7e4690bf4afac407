// Stand-in for Microsoft SQL Server, which can't be had here. A small TDS 7.4 server (Microsoft's
// MS-TDS protocol) on loopback that answers what System.Data.SqlClient sends for this project:
// PRELOGIN (no encryption), LOGIN7 with SQL logins, SQL batches and sp_executesql RPCs. Each
// database is a SQLite file in the data folder; Microsoft.Data.Sqlite runs the SQL as it is given,
// except `exec sp_tables 'name'`, which is answered from SQLite's own table list.
// Windows authentication can't work: it needs a Windows domain.
//
// dotnet SqlServer.dll [--port N] [--data DIR] [--login USER:PASSWORD]...
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Microsoft.Data.Sqlite;

static class SqlServer
{
	static readonly Dictionary<string, string> Logins = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
	static string DataDir = Path.Combine(AppContext.BaseDirectory, "data");
	// SQL_Latin1_General_CP1_CI_AS
	static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

	static void Main(string[] args)
	{
		int port = 1433;
		for (int i = 0; i < args.Length; i += 2)
		{
			string value = i + 1 < args.Length ? args[i + 1] : throw new ArgumentException("missing value after " + args[i]);
			switch (args[i])
			{
				case "--port": port = int.Parse(value); break;
				case "--data": DataDir = value; break;
				case "--login": AddLogin(value); break;
				default: throw new ArgumentException("usage: SqlServer [--port N] [--data DIR] [--login USER:PASSWORD]...");
			}
		}
		// Without --login the accounts come from logins.txt beside the program (USER:PASSWORD a line), else the defaults.
		string file = Path.Combine(AppContext.BaseDirectory, "logins.txt");
		if (Logins.Count == 0 && File.Exists(file))
			foreach (string line in File.ReadAllLines(file))
				if (line.Trim().Length > 0) AddLogin(line.Trim());
		if (Logins.Count == 0) { AddLogin("sa:secret"); AddLogin("dalvoto:dalvoto"); }
		Directory.CreateDirectory(DataDir);

		foreach (IPAddress address in new[] { IPAddress.Loopback, IPAddress.IPv6Loopback })
		{
			var listener = new TcpListener(address, port);
			listener.Start();
			new Thread(() => { while (true) { TcpClient c = listener.AcceptTcpClient(); new Thread(() => Serve(c)).Start(); } }).Start();
		}
		Console.WriteLine("SqlServer listening on localhost port " + port + ", data in " + DataDir);
	}

	static void AddLogin(string s)
	{
		int colon = s.IndexOf(':');
		if (colon <= 0) throw new ArgumentException("a login is USER:PASSWORD, not " + s);
		Logins[s.Substring(0, colon)] = s.Substring(colon + 1);
	}

	// One client connection: each request message gets one response message.
	static void Serve(TcpClient client)
	{
		SqliteConnection db = null;
		try
		{
			using (client)
			using (NetworkStream s = client.GetStream())
				while (true)
				{
					byte[] msg = Receive(s, out byte type);
					if (msg == null) return;
					var o = new MemoryStream();
					var w = new BinaryWriter(o);
					if (type == 0x12)
						// PRELOGIN: VERSION 16.0 and ENCRYPTION = ENCRYPT_NOT_SUP, so no TLS follows.
						w.Write(new byte[] { 0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 0xFF, 16, 0, 0, 0, 0, 0, 2 });
					else if (type == 0x10)
						db = Login(msg, w);
					else if (db == null)
						return;
					else if (type == 0x06)
						Done(w, 0xFD, 0x20, 0, 0); // attention: acknowledge it
					else
						try
						{
							if (type == 0x01)
								Execute(db, Text(msg, BitConverter.ToInt32(msg, 0), msg.Length), new List<(string, string)>(), w, false);
							else if (type == 0x03)
								Rpc(db, msg, w);
							else
								throw new NotSupportedException("Unsupported TDS message type " + type + ".");
						}
						catch (Exception e)
						{
							o.SetLength(0);
							Error(w, 50000, 16, e.Message);
							Done(w, (byte)(type == 0x03 ? 0xFE : 0xFD), 0x02, 0, 0);
						}
					Send(s, o.ToArray());
					if (type == 0x10 && db == null) return; // a failed login ends the connection
				}
		}
		catch (Exception) { } // a broken or malformed connection ends only itself
		finally { db?.Dispose(); }
	}

	// Reads one message (its packets joined up to the one marked end-of-message); null at end of stream.
	static byte[] Receive(Stream s, out byte type)
	{
		var msg = new MemoryStream();
		var header = new byte[8];
		type = 0;
		do
		{
			try { s.ReadExactly(header); } catch (EndOfStreamException) { return null; }
			type = header[0];
			var body = new byte[(header[2] << 8 | header[3]) - 8];
			s.ReadExactly(body);
			msg.Write(body);
		} while ((header[1] & 1) == 0);
		return msg.ToArray();
	}

	// Sends a response (type 4) in packets of at most 4096 bytes, the packet size given at login.
	static void Send(Stream s, byte[] data)
	{
		int pos = 0;
		byte id = 1;
		do
		{
			int n = Math.Min(4088, data.Length - pos);
			var packet = new byte[n + 8];
			packet[0] = 4;
			packet[1] = (byte)(pos + n == data.Length ? 1 : 0);
			packet[2] = (byte)((n + 8) >> 8);
			packet[3] = (byte)(n + 8);
			packet[6] = id++;
			Array.Copy(data, pos, packet, 8, n);
			s.Write(packet);
			pos += n;
		} while (pos < data.Length);
	}

	static int U16(byte[] m, int at) => m[at] | m[at + 1] << 8;

	static string Text(byte[] m, int from, int to) => Encoding.Unicode.GetString(m, from, to - from);

	// A LOGIN7 field given by its offset and length (in characters) at position `at`.
	static string Field(byte[] m, int at) => Text(m, U16(m, at), U16(m, at) + U16(m, at + 2) * 2);

	static SqliteConnection Login(byte[] m, BinaryWriter w)
	{
		string user = Field(m, 40), database = Field(m, 68);
		// The password's bytes had their halves swapped and were XORed with 0xA5.
		var password = new byte[U16(m, 46) * 2];
		for (int i = 0; i < password.Length; i++)
		{
			int b = m[U16(m, 44) + i] ^ 0xA5;
			password[i] = (byte)(b << 4 | b >> 4);
		}
		// A Windows (integrated) login has no user name here, so it fails like a wrong password.
		if (!Logins.TryGetValue(user, out string expected) || expected != Encoding.Unicode.GetString(password))
			Error(w, 18456, 14, "Login failed for user '" + user + "'.");
		else
		{
			if (database.Length == 0) database = "master";
			var db = new SqliteConnection("Data Source=" + Path.Combine(DataDir, database.ToLowerInvariant() + ".db"));
			db.Open();
			Token(w, 0xE3, t => { t.Write((byte)1); BVarChar(t, database); BVarChar(t, "master"); });
			Token(w, 0xE3, t => { t.Write((byte)7); t.Write((byte)5); t.Write(Collation); t.Write((byte)0); });
			Token(w, 0xE3, t => { t.Write((byte)4); BVarChar(t, "4096"); BVarChar(t, "4096"); });
			// LOGINACK: interface T-SQL, TDS 7.4, server name and version 16.0.
			Token(w, 0xAD, t => { t.Write((byte)1); t.Write(new byte[] { 0x74, 0, 0, 4 }); BVarChar(t, "SqlServer stand-in"); t.Write(new byte[] { 16, 0, 0, 0 }); });
			Done(w, 0xFD, 0, 0, 0);
			return db;
		}
		Done(w, 0xFD, 0x02, 0, 0);
		return null;
	}

	// sp_executesql: @stmt, the parameter list, then the named parameters (nvarchar values).
	static void Rpc(SqliteConnection db, byte[] m, BinaryWriter w)
	{
		int p = BitConverter.ToInt32(m, 0); // skip ALL_HEADERS
		string proc = "sp_executesql";
		if (U16(m, p) == 0xFFFF)
		{
			if (U16(m, p + 2) != 10) proc = "#" + U16(m, p + 2);
			p += 4;
		}
		else
		{
			proc = Text(m, p + 2, p + 2 + U16(m, p) * 2);
			p += 2 + U16(m, p) * 2;
		}
		if (!proc.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase))
			throw new NotSupportedException("Could not find stored procedure '" + proc + "'.");
		p += 2; // option flags
		var values = new List<(string, string)>();
		while (p < m.Length)
		{
			string name = Text(m, p + 1, p + 1 + m[p] * 2);
			p += 1 + m[p] * 2 + 1; // name, status flags
			byte type = m[p];
			if (type != 0xE7 && type != 0xEF)
				throw new NotSupportedException("Unsupported parameter type " + type + " for " + name + ".");
			int max = U16(m, p + 1);
			p += 8; // type, max length, collation
			string value = null;
			if (max == 0xFFFF)
			{
				// nvarchar(max): total length, then chunks up to a zero-length one
				bool isNull = BitConverter.ToInt64(m, p) == -1;
				p += 8;
				var sb = new StringBuilder();
				for (int n; !isNull && (n = BitConverter.ToInt32(m, p)) != 0; p += n) { p += 4; sb.Append(Text(m, p, p + n)); }
				if (!isNull) { value = sb.ToString(); p += 4; }
			}
			else
			{
				int n = U16(m, p);
				p += 2;
				if (n != 0xFFFF) { value = Text(m, p, p + n); p += n; }
			}
			values.Add((name, value));
		}
		Execute(db, values[0].Item2, values.GetRange(2, values.Count - 2), w, true);
	}

	static void Execute(SqliteConnection db, string sql, List<(string Name, string Value)> parameters, BinaryWriter w, bool rpc)
	{
		SqliteCommand cmd = db.CreateCommand();
		Match spTables = Regex.Match(sql, @"^\s*exec(ute)?\s+sp_tables\s+N?'([^']*)'\s*;?\s*$", RegexOptions.IgnoreCase);
		if (spTables.Success)
		{
			cmd.CommandText = "SELECT $db AS TABLE_QUALIFIER, 'dbo' AS TABLE_OWNER, name AS TABLE_NAME, upper(type) AS TABLE_TYPE, NULL AS REMARKS " +
				"FROM sqlite_master WHERE type IN ('table', 'view') AND name LIKE $name ORDER BY name";
			cmd.Parameters.AddWithValue("$db", Path.GetFileNameWithoutExtension(db.DataSource));
			cmd.Parameters.AddWithValue("$name", spTables.Groups[2].Value);
		}
		else
			cmd.CommandText = sql;
		foreach (var (name, value) in parameters)
			cmd.Parameters.AddWithValue(name, (object)value ?? DBNull.Value);

		using (SqliteDataReader r = cmd.ExecuteReader())
		{
			do
			{
				if (r.FieldCount == 0) continue;
				// Every column goes out as nullable nvarchar(4000).
				w.Write((byte)0x81);
				w.Write((ushort)r.FieldCount);
				for (int i = 0; i < r.FieldCount; i++)
				{
					w.Write(0);
					w.Write((ushort)1);
					w.Write((byte)0xE7);
					w.Write((ushort)8000);
					w.Write(Collation);
					BVarChar(w, r.GetName(i));
				}
				long rows = 0;
				for (; r.Read(); rows++)
				{
					w.Write((byte)0xD1);
					for (int i = 0; i < r.FieldCount; i++)
					{
						if (r.IsDBNull(i)) { w.Write((ushort)0xFFFF); continue; }
						byte[] b = Encoding.Unicode.GetBytes(Convert.ToString(r.GetValue(i), CultureInfo.InvariantCulture));
						w.Write((ushort)b.Length);
						w.Write(b);
					}
				}
				Done(w, (byte)(rpc ? 0xFF : 0xFD), 0x11, 0xC1, rows);
			} while (r.NextResult());
			int affected = r.RecordsAffected;
			Done(w, (byte)(rpc ? 0xFE : 0xFD), (ushort)(affected >= 0 ? 0x10 : 0), 0, Math.Max(affected, 0));
		}
	}

	static void Token(BinaryWriter w, byte type, Action<BinaryWriter> body)
	{
		var m = new MemoryStream();
		body(new BinaryWriter(m));
		w.Write(type);
		w.Write((ushort)m.Length);
		w.Write(m.ToArray());
	}

	static void BVarChar(BinaryWriter w, string s)
	{
		w.Write((byte)s.Length);
		w.Write(Encoding.Unicode.GetBytes(s));
	}

	static void Error(BinaryWriter w, int number, byte severity, string message) => Token(w, 0xAA, t =>
	{
		t.Write(number);
		t.Write((byte)1);
		t.Write(severity);
		t.Write((ushort)message.Length);
		t.Write(Encoding.Unicode.GetBytes(message));
		BVarChar(t, "localhost");
		BVarChar(t, "");
		t.Write(1);
	});

	// DONE, DONEPROC or DONEINPROC: status (0x01 more, 0x02 error, 0x10 count valid, 0x20 attention), command, row count.
	static void Done(BinaryWriter w, byte token, ushort status, ushort command, long count)
	{
		w.Write(token);
		w.Write(status);
		w.Write(command);
		w.Write(count);
	}
}
