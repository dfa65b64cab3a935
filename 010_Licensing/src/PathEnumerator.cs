using System;
using System.Runtime.CompilerServices;
using System.Data.SqlTypes;
using System.Data.Odbc;
using System.Data.OleDb;
using System.Data.Common;
using System.Xml.Serialization;
namespace Licensing {
	//This class allows you to easily parse a xml path string
	internal sealed class PathEnumerator
	{
	    // Instance Fields
	    private NodeList steps = null;
	    private int position = 0; //Index of the current step

		public void SetPath(string path)
		{
		    this.steps = ParsePath(path);
		    this.position = 0;
		}

		public string Next()
		{
		    string result;

		    // Null is returned both when no path has been set and when every step has already been
		    // handed out.
		    if (this.steps != null && HasNext()) {
		        var list = this.steps;
		        var index = this.position++;
		        result = ((string) (list.Get(index)));
		    } else {
		        result = null;
		    }

		    return result;
		}

		/*
		this function checks if there are any more steps in the path
		*/
		public bool HasNext()
		{
		    bool result = this.steps != null && this.position < this.steps.Count();

		    return result;
		}

		private static NodeList ParsePath(string path)
		{
		    NodeList list = new NodeList();

		    var start = 0;
		    // A null path throws here; an empty path yields an empty step list.
		    var length = path.Length;

		    //Check for empty string
		    if (length > 0) {
		        //Loop through entire string creating a parsed list of it as we go along
		        char previous = '0';
		        for (int i = 0; i < length; i++) {
		            var current = path[i];

		            switch (current) {
		                case '.':
		                    // Two dots in a row give a parent step, since the first dot already
		                    // ended the name before it.
		                    if (previous == '.') {
		                        //Add a parent (..)
		                        list.Add("..");

		                    } else if (i - start > 0) {
		                        //Add the relative XmlPathNode
		                        list.Add(TextEncoding2.Substring(path, start, i));
		                    }
		                    start = i + 1;
		                    break;
		                case '[':
		                    if (i - start > 0) {
		                        //Add the relative XmlPathNode
		                        list.Add(TextEncoding2.Substring(path, start, i));
		                    }
		                    // Start stays on the bracket so the closing bracket can decide how
		                    // much of the filter to keep.
		                    start = i;
		                    break;
		                case ']':
		                    // A quote right before the closing bracket means a quoted filter, and
		                    // start + 2 skips the bracket and the opening quote. Otherwise the
		                    // whole bracketed text is kept.
		                    if (previous == '\'') {
		                        //Add the filter
		                        list.Add(TextEncoding2.Substring(path, start + 2, i - 1));
		                    } else {
		                        list.Add(TextEncoding2.Substring(path, start, i + 1));
		                    }
		                    start = i + 1;
		                    break;
		                // A backslash only changes what previous holds for the next character.
		                case '\\':
		                    break;
		                default:
		                    break;
		            }

		            previous = current;
		        }

		        // Text after the last separator becomes the final step.
		        if (start < length) {
		            //Add last node to list
		            list.Add(TextEncoding2.Substring(path, start));
		        }
		        return list;
		    } else {
		        return list;
		    }
		}
	}
}
