/*
 * Parses file names of the form ticks[_seq].ext into a numeric order and compares names by that
 * order.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace BrataNia.Client.Sync.Model
{
	public class SequentialFileId
	{
		private readonly string _fileName;

		private readonly long _ticks;

		private readonly int _seq;

		public SequentialFileId(string fileName) 
		{
		    _fileName = fileName;

		    if (_fileName == null) {
		        throw new ArgumentException(string.Format("fileName is invalid [{0}]", fileName));
		    }

		    string fileNameWithoutExt = Path.GetFileNameWithoutExtension(_fileName);
		    if (fileNameWithoutExt == null)
		    {
		        throw new ArgumentException(string.Format("fileName [{0}] is invalid", fileName));
		    }

            // Parts beyond the second are ignored, and a non-numeric first or second part makes
            // long.Parse or int.Parse throw FormatException.
            var splittedParts = fileNameWithoutExt.Split('_');

            _ticks = long.Parse(splittedParts[0]);
            if (splittedParts.Count() > 1)
            {
                _seq = int.Parse(splittedParts[1]);
            }
		}

	    /// <summary>
	    /// unique seq no
	    /// </summary>
	    public long Seq
	    {
            // Seq adds the two parts, so '1000_3.xml' gives 1000 + 3 = 1003. A name without a
            // second part keeps seq at 0, so '1000.xml' gives 1000.
            get { return _ticks + _seq; }
	    }

	    public long Ticks
	    {
	        get { return _ticks; }
	    }

	    public override string ToString()
	    {
	        return _fileName;
	    }
	}

    class SequentialFileIdComparer : IComparer<string>
    {
        /// <summary>
        /// Both names are parsed on every comparison. Because only the sum counts, '1000_3' and
        /// '1001_2' both give 1003 and compare as equal.
        /// </summary>
        public int Compare(string x, string y)
        {
            var xx = new SequentialFileId(x);
            var yy = new SequentialFileId(y);

            if (xx.Seq == yy.Seq)
            {
                return 0;
            }
            if (xx.Seq > yy.Seq)
            {
                return 1;
            }

            return -1;
        }
    }
}
