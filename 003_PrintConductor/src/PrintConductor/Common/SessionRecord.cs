/*
 * Holds one printing session's data: file name, path, counts, size, page total, copies, errors,
 * start, end and last times, result, print settings, account mode and status, and an index that
 * starts at -1.
 */
using System;
using Utils;
using PrintConductor.Dictionaries;
using PrintConductor.Visitors;

namespace PrintConductor.Common
{
	public class SessionRecord
	{
		public string name;
		public string path;
		public int count;
		public long size;
		public DateTime startTime;
		public RC result;
		public int pageCount;
		public DateTime endTime;
		public CustomerContainerDic printSettings;
		public int copies;
		public int errorCount;
		public bool isFinished;
		public DateTime? lastTime;
		public AccountContainer.PrincipalPermissionMode permissionMode;
		public AccountContainer.Status status;
		public int index = -1;
	}
}
