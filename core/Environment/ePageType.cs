namespace OBRIVIA.Environment
{
    /// <summary>What a page shows of an object: a row, a row to edit, a list to search, a list in a dialog.</summary>
    public enum ePageType { view, edit, search, modal_search }
}
