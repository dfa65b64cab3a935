/*
 * Integer ids paired with short text codes for three import sources, plus a fixed income-type
 * code. Nothing here is computed.
 */
namespace DorriRex.Utils
{
    public class Constants
    {
        public const int WebApiSource = 5;
        public const string WebApiSourceCode = "WebAPI";
        public const int ImportFileSource = 6;
        public const string ImportFileSourceCode = "ImportFile";
        public const int SagePeopleImport = 11;
        public const string SagePeopleSourceCode = "SagePPL";
        public const string Stp2IncomeType = "WHM";
    }
}
