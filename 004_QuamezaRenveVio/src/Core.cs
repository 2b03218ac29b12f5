using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace Quameza.RenveVio
{
	public enum ReadReplyCode
	{
		LengthExceeded,
		TimeOut,
		UnKnownError
	}

	/// <summary>
	/// Thrown by Core.ReadLine when a line can't be read.
	/// </summary>
	public class ReadException : Exception
	{
		private ReadReplyCode m_ReadReplyCode;

		public ReadException(ReadReplyCode code, string message) : base(message)
		{
			m_ReadReplyCode = code;
		}

		public ReadReplyCode ReadReplyCode
		{
			get
			{
				return m_ReadReplyCode;
			}
		}
	}

	/// <summary>
	/// Socket and address helpers for the sessions.
	/// </summary>
	public class Core
	{
		/// <summary>
		/// "ip:port" to "ip".
		/// </summary>
		public static string ParseIP_from_EndPoint(string endPoint)
		{
			int iColon = endPoint.LastIndexOf(':');
			return iColon < 0 ? endPoint : endPoint.Substring(0, iColon);
		}

		/// <summary>
		/// The host name of the address, or "" when it can't be resolved.
		/// </summary>
		public static string GetHostName(string ip)
		{
			try
			{
				return Dns.GetHostEntry(IPAddress.Parse(ip)).HostName;
			}
			catch
			{
				return "";
			}
		}

		/// <summary>
		/// The command text after the command name, trimmed.
		/// </summary>
		public static string GetArgsText(string text, string command)
		{
			string argsText = text.TrimStart();
			if (argsText.ToUpper().StartsWith(command.ToUpper()))
			{
				argsText = argsText.Substring(command.Length);
			}
			return argsText.Trim();
		}

		/// <summary>
		/// Reads one line ending in CR LF (UTF-16 when isUnicode, else ASCII). A line of more than
		/// maxLength bytes is read to its end and refused; idleTimeOut (ms) bounds each wait for data.
		/// </summary>
		public static string ReadLine(Socket socket, int maxLength, int idleTimeOut, bool removeLineEnd, bool isUnicode)
		{
			Encoding encoding = isUnicode ? Encoding.Unicode : Encoding.ASCII;
			byte[] lineEnd = encoding.GetBytes("\r\n");
			byte[] tail = new byte[lineEnd.Length];
			byte[] b = new byte[1];
			MemoryStream line = new MemoryStream();
			int total = 0;
			try
			{
				while (true)
				{
					if (!socket.Poll(idleTimeOut * 1000, SelectMode.SelectRead))
					{
						throw new ReadException(ReadReplyCode.TimeOut, "Read timeout");
					}
					if (socket.Receive(b) == 0)
					{
						throw new ReadException(ReadReplyCode.UnKnownError, "Connection closed");
					}
					total++;
					if (total <= maxLength)
					{
						line.WriteByte(b[0]);
					}
					Array.Copy(tail, 1, tail, 0, tail.Length - 1);
					tail[tail.Length - 1] = b[0];
					if (total % (lineEnd.Length / 2) == 0 && BitConverter.ToString(tail) == BitConverter.ToString(lineEnd))
					{
						break;
					}
				}
			}
			catch (SocketException x)
			{
				throw new ReadException(ReadReplyCode.UnKnownError, x.Message);
			}
			if (total > maxLength)
			{
				throw new ReadException(ReadReplyCode.LengthExceeded, "Line too long");
			}
			string text = encoding.GetString(line.ToArray());
			return removeLineEnd ? text.Substring(0, text.Length - 2) : text;
		}
	}
}
