/*
 * Describes one scenario by id, peril, file name and URL, as held in Assessment.ScenarioInfo.
 */
namespace Sistema_R_Core.Common
{
    class Scenario
    {
        public int IdScenario { get; set; }
        public string Peril { get; set; }
        public string Filename { get; set; }
        public string URL { get; set; }
    }
}
