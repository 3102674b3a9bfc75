namespace RalveLin
{
    /// <summary>
    /// A user data value that takes part in copying and display of the UserData it is kept in.
    /// </summary>
    public interface IManageUserData
    {
        object Clone();
        UserInterface.IShowProperty GetShowProperty();
        void Overriding(IManageUserData newValue);
    }
}
