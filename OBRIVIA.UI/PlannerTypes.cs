namespace OBRIVIA.UI
{
    /// <summary>
    /// The names the planner (Planner.backend.cs) reads its configuration by (db/75_views.sql): a planner (flxApp_Planner), its
    /// modes (flxApp_PlannerModes: the groups of the first column, from a view of an object) and each mode's cards
    /// (flxApp_PlannerModesCards: a view of an object, placed by a row id and a date); and the columns it adds to the cards.
    /// </summary>
    public static class PlannerTypes
    {
        public const string PlannerEntity = "flxApp_Planner";
        public const string PlannerModesEntity = "flxApp_PlannerModes";
        public const string ModesCollection = "flxApp_PlannerModes";
        public const string ModesCardsEntity = "flxApp_PlannerModesCards";
        /// <summary>The cards with their mode's name (flxv_PlannerModesCards), so that they sort like the modes.</summary>
        public const string ModesCardsCollection = "flxv_PlannerModesCards";

        // Filters, each followed by a value in quotes; OrderByModesName closes the quotes and sorts.
        public const string PlannerId = "PlannerId = ";
        public const string PlannerModesCardsPlannerModeId = "ModeId = ";
        public const string OrderByModesName = "' order by ModeName";

        // SQL of the configuration database: {0} an object's name; CardWhere: {0} the date column, {1} the day, {2} the
        // table, {3} the row id column, {4} the row id.
        public const string ObjectsName = "select coalesce((select ObjectName from sysObject where DefaultChild = '{0}'), '{0}')";
        public const string ObjectsTableName = "select TableName from sysObject where ObjectName = '{0}'";
        public const string CardWhere = "cast({2}.{0} as date) = '{1}' and cast({2}.{3} as text) = '{4}'";

        public const string PlannerModesFieldId = "ModeId";
        public const string PlannerModesCardsFieldId = "ModeCardId";
        public const string PlannerDefaultMode = "PlannerDefaultMode";
        public const string PlannerName = "PlannerName";
        public const string PlannerMonthView = "PlannerMonthView";
        public const string ModeName = "ModeName";
        public const string ModeTitle = "ModeTitle";
        public const string ModesGroupingObject = "GroupingObject";
        public const string ModesGroupingView = "GroupingView";
        public const string ModesGroupingId = "GroupingId";
        public const string ModesGroupingTemplate = "GroupingTemplate";
        public const string ModesDayToolbar = "DayToolbar";
        public const string ModeCellToolbar = "CellToolbar";
        public const string ModeDetails = "Details";
        public const string ModeDetailCollection = "DetailCollection";
        public const string ModeDetailView = "DetailView";
        public const string ModeDetailTemplate = "DetailTemplate";
        public const string ModeFirstColumnFilter = "FirstColumnFilter";
        public const string CardColName = "CardObjectName";
        public const string CardView = "CardView";
        public const string CardRowId = "CardRowId";
        public const string CardDate = "CardDate";
        public const string CardBody = "CardBody";
        public const string CardClassName = "CardClassName";
        public const string CardStyle = "CardStyle";
        public const string CardDraggable = "Draggable";
        public const string CardDraggableColName = "DraggableObjectName";
        public const string CardDraggableView = "DraggableView";
        public const string CardDraggableObjectId = "DraggableObjectId";
        public const string CardDraggableBody = "DraggableBody";
        public const string CardDraggablesRefresh = "DraggablesRefresh";
        public const string CardDraggableTitle = "DraggableTitle";
        public const string CardDraggableFilter = "DraggableFilter";
        public const string CardDraggableRows = "DraggableRows";
        public const string CardRows = "CardRows";
        public const string CardOnAdd = "OnAdd";
        public const string CardOnMove = "OnMove";
        public const string CardOnDelete = "OnDelete";
        public const string Order = "CardOrder";
        public const string FieldEditableTarget = "EditableTarget";

        // The columns added to each card (lower case, as the cards' own).
        public const string FieldClassName = "ClassName";
        public const string FieldClassNameLower = "classname";
        public const string CardViewOrderColName = "cardorder";
        public const string FieldEditable = "editable";
        public const string FieldEditableTargetCard = "editabletarget";
        public const string cardViewDateColName = "carddatetext";
        public const string cardViewDateFormat = "yyyy-MM-dd";

        /// <summary>The marker of a draggable cards' view that takes the planner's filter.</summary>
        public const string VarPlaceholder = "_Where";
        public const string Week = "week";
        public const string NoInfoInPlanner = "The planner's mode shows no cards.";
        public const string NoPlannerModesSettings = "The planner has no modes.";

        public enum eTimeModes { week, month }

        public static class eEntity
        {
            public const string Entity_Editable = "Editable";
        }
    }
}
