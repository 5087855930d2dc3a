/*
 * A plain list of asset rows passed to GenerateAssetsTable.
 */
using System.Collections.Generic;

namespace ReportGenerator
{
    public class GraphicTableData : List<GraphicTableRow>
    {

    }
}
