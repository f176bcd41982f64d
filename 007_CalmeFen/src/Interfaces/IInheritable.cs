namespace CalmeFen.Interfaces {
    public interface IInheritable {
        /// <summary>
        /// Las entidades estaban siendo herededadas como en YQ4? Si lo estaban, han sido modficadas desde el deshacer herencia?
        /// </summary>
        EnumInheritStatus inherited { get; set; }
        /// <summary>
        /// Gives back the JSON of parent and this item through jsonP and jsonT, which are set even
        /// when the call returns false.
        /// </summary>
        bool IsUpdated(IInheritable parent, out string jsonP ,out string jsonT);
    }
}
