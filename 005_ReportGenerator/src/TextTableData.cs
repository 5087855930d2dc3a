/*
 * A plain list of text table rows passed to GenerateTextTable.
 */
using System.Collections.Generic;

namespace ReportGenerator
{
	public class TextTableData : List<TextTableRow>
	{

	}
}
