// Run after a successful PIN check (PageHelper.RunStartupScript); it has nothing to do by default.
