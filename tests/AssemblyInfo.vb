'フォームと共有変数を使うため、テストは順に実行する
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
