// Small working replacement for the ExiledToolkit sibling plug-in: what the toolkit holds for one
// run of the game, dropped at once for a new start (the stand-in's way to start the game again).
namespace ExiledToolkit;

public static class Host
{
    public static void Reset()
    {
        Claims.Reset();
        WorldRules.Reset();
        LiveSettings.Reset();
        Game.GameLanguage.Current = GameCore.HotUpdate.LanguageType.English;
        Game.GameKeys.Reset();
        Game.Typing.IsActive = false;
        Game.InputGate.Reset();
        Web.PageInbox.Reset();
        Web.Toasts.Reset();
        Web.WebKeyboard.Reset();
        lock (Web.WebPage.Pages) Web.WebPage.Pages.Clear();
    }
}
