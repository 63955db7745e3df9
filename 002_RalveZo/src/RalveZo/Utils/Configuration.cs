using RalveZo.Models;

namespace RalveZo.Utils
{
    /// <summary>
    /// One row of a site's settings as the editor shows it: the Site property's name, its value and
    /// the kind of cell that edits it.
    /// </summary>
    public class Configuration
    {
        public string Name { get; set; }
        public object Value { get; set; }
        public CellType CellType { get; set; }
    }
}
