namespace ReportGenerator
{
    /// <summary>
    /// Why 002 started the report generator. 002 answers the generator's WM_USER + 1 with
    /// (int)ReportGeneratorModes, which MainWindow takes as its ViewMode (0 = editor view, else
    /// print view). Also compiled into 002 (ImpressionScribe) as a linked file.
    /// </summary>
    public enum ReportGeneratorModes
    {
        /// <summary>Started as $REPORT_GENERATOR: the report designer</summary>
        EDIT = 0,

        /// <summary>Started as $REPORT_PRINTER: the print view</summary>
        PRINT = 1
    }
}
