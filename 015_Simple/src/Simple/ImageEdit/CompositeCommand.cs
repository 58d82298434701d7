/*
 * Chains image commands: each command in Commands gets the previous one's result, and the last
 * image is returned; an empty list returns the input image unchanged.
 */
using System.Collections.Generic;
using Atalasoft.Imaging;
using Atalasoft.Imaging.ImageProcessing;

namespace Simple.ImageEdit
{
    /// <summary>Applies its commands one after the other, each to the last one's result.</summary>
    public class CompositeCommand : ImageCommand
    {
        public List<ImageCommand> Commands { get; private set; } = new List<ImageCommand>();

        protected override ImageResults PerformActualCommand(AtalaImage image)
        {
            AtalaImage current = image;
            foreach (ImageCommand c in Commands)
            {
                // OR keeps a child's own true flag, so the composite can only switch it on, and
                // the change stays on the child afterwards.
                c.ApplyToAnyPixelFormat |= ApplyToAnyPixelFormat;
                current = c.Apply(current).Image;
            }
            return new ImageResults(current);
        }
    }
}
