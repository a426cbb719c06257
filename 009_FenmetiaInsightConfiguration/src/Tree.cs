/*
 * A tree root is a TreeNode that can start with data.
 */
namespace Fenmetia.Insight.Configuration
{
  public class Tree<T> : TreeNode<T>
  {

    public Tree()
    {
    }

    public Tree(T data)
    {
      this.Data = data;
    }

  }
}
