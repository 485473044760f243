namespace DevComponents.DotNetBar
{
}
