/*
 * An enum of thirteen content kinds, numbered 0 (Icon) to 12 (Upgrade) in declaration order.
 */
namespace ModManager
{
	public enum ModContentType
	{
		Icon,
		Texture,
		Model,
		Paintbrush,
		Face,
		Skin,
		GlobalScript,
		Entity,
		Item,
		Mail,
		Quest,
		Crafting,
		Upgrade
	}
}
