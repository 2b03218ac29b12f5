// Stand-in for Microsoft SQL Server: a TDS listener on loopback that runs the TMS database's T-SQL on SQLite.
//
// Start (from the checkout's root):  mono SqlServer.exe [port] [schema folder] [database file]
//   defaults: 14330, 001_part/db, out/db/TMS.db. At each start the database file is made afresh from
//   the folder's *.sql files, run in name order. Any login is accepted. Stop it by killing it.
//
// The T-SQL subset (what the schema, its procedures and the callers' SQL may use):
// - Files: batches separated by GO lines. A batch is either one CREATE PROCEDURE / CREATE PROC
//   name [@param type [= default] [OUTPUT], ...] AS [BEGIN] statements [END], or plain statements.
// - Statements end with ';' (a procedure body is a list of them). Comments: -- and /* */.
// - Tables: CREATE TABLE with the types int, smallint, tinyint, bigint, bit, decimal(p,s), money,
//   float, datetime, char/varchar/nchar/nvarchar(n), text, ntext; a key column written
//   "int IDENTITY(1,1) PRIMARY KEY"; DEFAULT (GETDATE()). Text compares without regard to case.
// - Statements that SQLite takes as they are: SELECT (joins, GROUP BY, ORDER BY, CASE, sub-queries),
//   INSERT (one or more VALUES rows, or SELECT), UPDATE, DELETE, CREATE INDEX; '' quoting, [names].
// - Translated: GETDATE() (local time), ISNULL, SCOPE_IDENTITY() and @@IDENTITY, @@ROWCOUNT,
//   N'text', dbo. prefixes, TOP n / TOP (n) / TOP (@n) in a statement's outer SELECT; SET NOCOUNT ON/OFF is dropped.
// - @name: a parameter of the procedure, of sp_executesql, or of the command.
// - EXEC[UTE] proc args: args by position or as @param = value, each a @name, a number, 'text' or NULL.
//   RETURN [n] ends a procedure with that return status (0 otherwise).
// - Not in the subset: DECLARE, SET @v, IF/WHILE, temporary tables, transactions, '+' to join text,
//   CONVERT/CAST to dates, DATEADD/DATEDIFF.
// - Dates are kept as text 'yyyy-MM-dd HH:mm:ss', so seed dates are written that way and compare as text.
// - Result columns come back typed by the column's declared type: int types as int/smallint/tinyint/
//   bigint, bit as bit, decimal/money as decimal, float as float, datetime/date as datetime, the rest
//   as nvarchar; an expression column takes its type from its values (whole numbers give int).
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace SqlServer
{
    class Program
    {
        static int Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 14330;
            string schemaDir = Path.GetFullPath(args.Length > 1 ? args[1] : "001_part/db");
            string dbFile = Path.GetFullPath(args.Length > 2 ? args[2] : "out/db/TMS.db");
            try
            {
                Engine.Load(schemaDir, dbFile);
            }
            catch (Exception e)
            {
                Console.WriteLine("Loading " + schemaDir + " failed: " + e.Message);
                return 1;
            }
            TcpListener listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" + port + ", database " + dbFile + " from " + schemaDir);
            int next = 0;
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                Session session = new Session(client, ++next, dbFile);
                Thread t = new Thread(session.Run);
                t.IsBackground = true;
                t.Start();
            }
        }
    }
}
