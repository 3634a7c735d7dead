namespace DorneVik.Model
{

    /// <summary>
    /// Base class for objects in the Model Namespace.  A ModelObject can be
    /// uniquely identified by its identifier.  The property Id is a long, 
    /// which at initialisation has a default value of 0.  
    /// <para/>
    /// A ModelObject can be one that represents a mirroring volume or any other object of the model.  
    /// </summary>
    public abstract class ModelObject
    {

        protected long id;

        /// <summary>
        /// Constructor creating a default ModelObject.  The id is set to the default value of 
        /// 0.
        /// </summary>
        public ModelObject()
        {
            // default for long is 0, the same value the field would hold unassigned.
            id = default;
        }

        /// <summary>
        /// Construct a ModelObject that has an id.
        /// </summary>
        /// <param name="id">A unique long identifier for a derived object.</param>
        public ModelObject(long id)
        {
            this.id = id;
        }

        /// <summary>
        /// The identifier of a ModelObject.
        /// </summary>
        public long Id
        {
            get
            {
                return id;
            }
        }
    }
}
